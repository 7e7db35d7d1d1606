''' <summary>
''' Checks UserListe against two seeded entries: case-insensitive name uniqueness, removal by full
''' entry or by name, and a save-load round trip.
''' </summary>
Public Class UserListeTests
    Private ReadOnly Users As New UserListe()

    ''' <summary>
    ''' xUnit builds a fresh instance per test, so each test starts from exactly these two entries.
    ''' </summary>
    Public Sub New()
        Users.Add("Vertrieb", "scan1", "vertrieb@example.org")
        Users.Add("Einkauf", "scan2", "einkauf@example.org")
    End Sub

    <Fact>
    Public Sub Add_RefusesANameThatDiffersOnlyInCase()
        Assert.ThrowsAny(Of Exception)(Sub() Users.Add("VERTRIEB", "scan3", ""))
        Assert.Equal(2, Users.Liste.Count)
    End Sub

    <Fact>
    Public Sub Remove_TakesTheWholeEntryOrTheName()
        ' A mismatched mail address leaves the entry in place.
        Assert.False(Users.Remove("Vertrieb", "scan1", "anders@example.org"))
        Assert.True(Users.Remove("Vertrieb", "scan1", "vertrieb@example.org"))
        Assert.True(Users.Remove("EINKAUF"))
        Assert.False(Users.Remove("Einkauf"))
        Assert.Empty(Users.Liste)
    End Sub

    <Fact>
    Public Sub SaveThenLoading_GivesTheSameEntries()
        Users.Save()

        ' Loading returns the list, so a fresh instance's entries are compared with the saved
        ' ones.
        Assert.Equal(Users.Liste, New UserListe().Loading().Liste)
    End Sub
End Class
