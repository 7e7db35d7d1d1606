''' <summary>
''' Runs Tobit against the folder-based DvApi32 classes and checks the files it writes, moves and
''' deletes. Each test instance gets its own random temp folder, which Dispose removes with
''' everything inside it. The AddDokument tests point DVAPI32_ROOT into that folder so the archive
''' tree lands there too. The fax tests copy a two-page FAX.TIF from the current directory and pass
''' a Protokoll as Log.
''' </summary>
Public Class TobitTests
    Implements IDisposable

    Private ReadOnly Tobit As New Tobit()
    ''' <summary>
    ''' Ends with a separator so tests can append file names directly, as Tobit's own path building
    ''' does.
    ''' </summary>
    Private ReadOnly Ordner As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName & Path.DirectorySeparatorChar

    ' Takes the place of the list box that a caller hands in as Log.
    Public Class Protokoll
        ''' <summary>
        ''' A public Items list is enough, because KickFaxToTobit calls Log.Items.Insert late bound.
        ''' </summary>
        Public Items As New List(Of String)
    End Class

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Ordner, True)
    End Sub

    <Fact>
    Public Sub AddDokument_FilesTheScanIntoMFP4David()
        ' The variable is process-wide. MFP4David does not exist yet under this root, so
        ' AddDokument takes its CreateArchive fallback.
        Environment.SetEnvironmentVariable("DVAPI32_ROOT", Ordner & "David")
        File.WriteAllText(Ordner & "scan.hps", "ScannerModelName = HP9250C" & vbLf & "MenuTagAnswer0 = Rechnung" & vbLf & "MenuTagAnswer1 = Vertrieb")
        File.WriteAllText(Ordner & "scan.pdf", "%PDF scan")

        Assert.True(Tobit.AddDokument(Ordner, Ordner & "scan.hps"))

        Dim Eintrag As String = Path.Combine(Ordner, "David", "MFP4David", "1")
        ' The menu answers are joined into the subject, and SRFrom takes the scanner model. The
        ' lines are expected in the order AddDokument sets the fields.
        Assert.Equal({"ExtDocType=2", "ErrorNo=72", "Subject=Rechnung, Vertrieb", "SRFrom=HP9250C", "ExternalExtension=.pdf"}, File.ReadAllLines(Path.Combine(Eintrag, "Fields.txt")))
        Assert.Equal("%PDF scan", File.ReadAllText(Path.Combine(Eintrag, "scan.pdf")))
        ' Both source files go only after the entry is saved.
        Assert.False(File.Exists(Ordner & "scan.hps") OrElse File.Exists(Ordner & "scan.pdf"))
    End Sub

    <Fact>
    Public Sub AddDokument_FailsWithoutHpsOrScanFile()
        ' A missing .hps makes ReadHPS return Nothing.
        Assert.False(Tobit.AddDokument(Ordner, Ordner & "fehlt.hps"))

        File.WriteAllText(Ordner & "scan.hps", "ScannerModelName = HP9250C")
        ' With no tif, pdf or bmp beside it, the call fails and the .hps stays.
        Assert.False(Tobit.AddDokument(Ordner, Ordner & "scan.hps"))
        Assert.True(File.Exists(Ordner & "scan.hps"))
    End Sub

    <Fact>
    Public Sub ReadHPS_ReadsModelAndMenuAnswers()
        File.WriteAllText(Ordner & "scan.hps", "ScannerModelName = HP9250C" & vbLf & "NumberOfMenuTags = 2" & vbLf & "MenuTagAnswer0 = Rechnung" & vbLf & "MenuTagAnswer1 = Vertrieb")

        ' Only three slots are compared, since slots 3 to 5 stay Nothing. NumberOfMenuTags is read
        ' but ignored.
        Assert.Equal({"HP9250C", "Rechnung", "Vertrieb"}, Tobit.ReadHPS(Ordner, Ordner & "scan.hps").Take(3))
        Assert.Null(Tobit.ReadHPS(Ordner, Ordner & "fehlt.hps"))
    End Sub

    <Fact>
    Public Sub ReadHPF_ReadsTheTaggedValues()
        File.WriteAllText(Ordner & "fax.hpf", "##ScannerName HP9250C" & vbLf & "##UserName HP_SCANNER-scan1" & vbLf & "##Filename fax.tif" & vbLf & "##dial 0301234" & vbLf & "##description Angebot")

        Assert.Equal({"@@own HP_SCANNER-scan1", "@@Image fax.tif", "@@Nummer 0301234", "@@Subject Angebot"}, Tobit.ReadHPF(Ordner, Ordner & "fax.hpf").Take(4))
        Assert.Null(Tobit.ReadHPF(Ordner, Ordner & "fehlt.hpf"))
    End Sub

    <Fact>
    Public Sub KickFaxToTobit_WritesOneBmpPerPageAndTheFaxFile()
        Dim Api As String = Directory.CreateDirectory(Ordner & "api").FullName & Path.DirectorySeparatorChar
        ' Judging by the pixel checks below, page 1 starts white and page 2 black.
        File.Copy("FAX.TIF", Ordner & "FAX.TIF")
        ' Two dial lines give five list entries, so the numbers become NUMMERNLISTE lines and the
        ' log reports a broadcast.
        File.WriteAllText(Ordner & "fax1.hpf", "##ScannerName HP9250C" & vbLf & "##UserName HP_SCANNER-scan1" & vbLf & "##Filename FAX.TIF" & vbLf & "##dial 0301234" & vbLf & "##dial 0405678")
        Dim Users As New UserListe()
        ' Maps the user name left after stripping "HP_SCANNER-" to Vertrieb, which becomes the
        ' owner.
        Users.Add("Vertrieb", "scan1", "vertrieb@example.org")
        Dim Log As New Protokoll()
        Log.Items.Add("alt")

        Tobit.KickFaxToTobit(Api, Ordner & "fax1.hpf", Users, True, Log)

        ' The double space comes from removing "##ScannerName" without its space. The page names
        ' drop ".TIF" and add ".00" plus the page number.
        Assert.Equal({"@@DataFormat Fax", "@@Subject Fax von  HP9250C", "@@Owner Vertrieb", "@@Userhold Ja", "@@NUMMERNLISTE 0301234", "@@NUMMERNLISTE 0405678",
                      "@@APIImage " & Api & "FAX.001 DEL", "@@EOP", "@@APIImage " & Api & "FAX.002 DEL", "@@EOP"}, File.ReadAllLines(Api & "fax1"))
        For Seite = 1 To 2
            Using Bmp As New Bitmap(Api & "FAX.00" & Seite)
                Assert.Equal(If(Seite = 1, Color.White, Color.Black).ToArgb(), Bmp.GetPixel(0, 0).ToArgb())
            End Using
        Next
        Assert.False(File.Exists(Ordner & "fax1.hpf") OrElse File.Exists(Ordner & "FAX.TIF"))
        Assert.EndsWith(" - Faxrundsendung versendet von Vertrieb", Log.Items(0))
        ' Insert(0) pushes the older entry down.
        Assert.Equal("alt", Log.Items(1))
    End Sub

    <Fact>
    Public Sub KickFaxToTobit_LogsErrorsAndKeepsTheJobFiles()
        Dim Api As String = Directory.CreateDirectory(Ordner & "api").FullName & Path.DirectorySeparatorChar
        Dim Job As String = Directory.CreateDirectory(Ordner & "job").FullName & Path.DirectorySeparatorChar
        File.Copy("FAX.TIF", Ordner & "x.tif")
        ' "..\x.tif" resolves outside the job folder, so it is rejected before any conversion.
        File.WriteAllText(Job & "fax1.hpf", "##ScannerName HP9250C" & vbLf & "##UserName HP_SCANNER-scan1" & vbLf & "##Filename ..\x.tif" & vbLf & "##dial 0301234")
        Dim Log As New Protokoll()

        Tobit.KickFaxToTobit(Api, Job & "fax1.hpf", New UserListe(), False, Log)

        Assert.Contains("Ungültiger Bilddateiname", Log.Items(0))
        Assert.Empty(Directory.GetFiles(Api))
        Assert.True(File.Exists(Job & "fax1.hpf") AndAlso File.Exists(Ordner & "x.tif"))

        ' The fax file can't be written while a folder of its name is in the way.
        File.Copy("FAX.TIF", Job & "x.tif")
        File.WriteAllText(Job & "fax2.hpf", "##ScannerName HP9250C" & vbLf & "##UserName HP_SCANNER-scan1" & vbLf & "##Filename x.tif" & vbLf & "##dial 0301234")
        ' The folder makes the StreamWriter fail after the pages were converted, so CreateTobitFax
        ' throws and both job files survive.
        Directory.CreateDirectory(Api & "fax2")

        Tobit.KickFaxToTobit(Api, Job & "fax2.hpf", New UserListe(), False, Log)

        Assert.DoesNotContain("versendet", Log.Items(0))
        Assert.True(File.Exists(Job & "fax2.hpf") AndAlso File.Exists(Job & "x.tif"))
    End Sub

    <Fact>
    Public Sub ConvertTiffToBmp_NamesTheFileThatIsNoImage()
        File.WriteAllText(Ordner & "kein.tif", "kein Bild")

        ' FromStream fails on the text, and the wrapped message must name the file.
        Dim Fehler As Exception = Assert.ThrowsAny(Of Exception)(Function() Tobit.ConvertTiffToBmp(Ordner & "kein.tif", Ordner))
        Assert.Contains(Ordner & "kein.tif", Fehler.Message)
    End Sub
End Class
