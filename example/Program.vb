' Runs one job of the library from the command line:
'   scan <file.hps>                    files the scan beside it into the archive MFP4David
'   fax <file.hpf> <API directory/>   writes the fax job into the API directory
'   user <Name> <HPUser> <Email>       adds a user to UserListe.xml
Module Program
    Sub Main(ByVal Args As String())
        Dim Tobit As New Tobit()
        Dim Users As New UserListe()
        If File.Exists(Path.Combine(My.Application.Info.DirectoryPath, "UserListe.xml")) Then Users = Users.Loading()

        Select Case Args(0)
            Case "scan"
                Console.WriteLine(Tobit.AddDokument(Path.GetDirectoryName(Path.GetFullPath(Args(1))), Args(1)))
            Case "fax"
                Dim Log As New ListBox()
                Tobit.KickFaxToTobit(Args(2), Args(1), Users, False, Log)
                For Each Eintrag As Object In Log.Items
                    Console.WriteLine(Eintrag)
                Next
            Case "user"
                Users.Add(Args(1), Args(2), Args(3))
                Users.Save()
        End Select
    End Sub
End Module
