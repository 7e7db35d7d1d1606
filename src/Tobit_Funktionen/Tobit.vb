Imports System.Xml.Serialization
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging

Namespace Tobit_Funktionen
    ''' <summary>
    ''' Files scanner output into the MFP4David archive and turns fax jobs into API fax files with
    ''' one image per page.
    ''' </summary>
    Public Class Tobit
#Region "Sub AddDocument"
        ''' <summary>
        ''' Fügt ein Dokument inkl. Wert der MenuTags ins Tobit ein
        ''' </summary>
        ''' <param name="Eingang">Welcher Eingang wird verwendet</param>
        ''' <param name="Datei">Pfad und Dateiname der .hps-Datei</param>
        ''' <returns>True bei Erfolg, ansonsten False</returns>
        ''' <remarks>Es wird immer in das Archive MFP4David eingefügt. Ensprechende Gruppen und Rechte müssen im Tobit eingestellt sein</remarks>
        Public Function AddDokument(ByVal Eingang As String, ByVal Datei As String) As Boolean
            ' Returns False when the .hps file is missing, when no tif, pdf or bmp lies beside it,
            ' or when the archive cannot be created.
            Dim dvNetAppl As DvApi32.IApplication = CreateObject("DVOBJAPILib.DvISEApi")
            Dim dvNetUser As DvApi32.Account = dvNetAppl.Logon("", "", "", "", "", "AUTH")
            Dim Werte As String() = ReadHPS(Eingang, Datei)
            If Werte Is Nothing Then
                dvNetUser.Logoff()
                Return False
            End If
            'Standartwerte einsetzen
            If Werte(0) = "" Then Werte(0) = "MFP4Tobit"

            'Prafen ob es eine Bild oder pdf-Datei gibt dies wird das einzufügen Dokument sein
            Dim FIHps As FileInfo = New FileInfo(Datei)
            Dim DateiInfoFür_Dokument As FileInfo
            Dim Dokumentname As String = FIHps.DirectoryName & "\" & FIHps.Name
            ' Strips the extension so the scan file with the same base name can be found beside
            ' the .hps file.
            Dokumentname = Dokumentname.Replace(".hps", "")
            Dokumentname = Dokumentname.Replace(".HPS", "")
            ' Checked in the order tif, pdf, bmp. When several exist, only the first one found is
            ' archived and deleted.
            If File.Exists(Dokumentname & ".tif") Then
                DateiInfoFür_Dokument = New FileInfo(Dokumentname & ".tif")
            ElseIf File.Exists(Dokumentname & ".pdf") Then
                DateiInfoFür_Dokument = New FileInfo(Dokumentname & ".pdf")
            ElseIf File.Exists(Dokumentname & ".bmp") Then
                DateiInfoFür_Dokument = New FileInfo(Dokumentname & ".bmp")
            Else
                ' Leaves both files in place and returns False.
                dvNetUser.Logoff()
                Exit Function
            End If

            Dim Archiv As DvApi32.Archive
            'ArchiveDir abrufen
            Archiv = dvNetUser.GetSpecialArchive(DvApi32.DvArchiveTypes.adArchive)

            Try
                ' Throws when MFP4David does not exist yet, and creating it is the fallback.
                Archiv = dvNetUser.GetArchive(Archiv.FullPath & "\MFP4David")

            Catch ex As Exception
                Try

                    Archiv = Archiv.CreateArchive("MFP4David{MFP4David}")

                Catch ex1 As Exception
                    MsgBox("Fehler, bei Erstellung des MFP4David Archives" & vbCrLf & ex1.Message, MsgBoxStyle.Critical, "Fehler")
                    dvNetUser.Logoff()
                    Return False
                End Try
            End Try

            ' Das anzuzeigende Dokument wird eingefügt
            Dim EingefügtesDokument As DvApi32.MessageItem2       ' Zugriff auf das eingefügte Objekt
            EingefügtesDokument = Archiv.CreateArchiveEntry(DvApi32.DvItemTypes.diDocument) ' Neues Dokument hinzufügen
            'Extrnes Dokument
            EingefügtesDokument.Fields("ExtDocType").Value = 2
            'Fehlerbed
            EingefügtesDokument.Fields("ErrorNo").Value = 72

            ' With no menu answers the subject is the file name without extension. Otherwise the
            ' two answers are joined, e.g. "Invoice" and "Sales" give "Invoice, Sales", and a
            ' single answer leaves a trailing ", ".
            If Werte(1) = "" And Werte(2) = "" Then
                'Dokumentennamen zusammenbasteln
                Dim Dn As String = FIHps.Name.Replace(".HPS", "")
                Dn = Dn.Replace(".hps", "")
                EingefügtesDokument.Fields("Subject").Value = Dn
            Else
                EingefügtesDokument.Fields("Subject").Value = Werte(1) & ", " & Werte(2)
            End If

            EingefügtesDokument.Fields("SRFrom").Value = Werte(0) & ""
            EingefügtesDokument.Fields("ExternalExtension").Value = DateiInfoFür_Dokument.Extension

            'Dateianhängen
            EingefügtesDokument.Attachments.Add(DateiInfoFür_Dokument.FullName)

            ' Ab jetzt im Archiv Schreibzugriff auf das Dokument möglich (RWC-Modus) 
            ' Dokument und Anhang werden gleichzeitig gespeichert
            EingefügtesDokument.Save()

            'Abmelden
            dvNetUser.Logoff()

            ' The source files are removed only after Save, so a failed save leaves them for
            ' another attempt. Deletion repeats every 100 ms until no IOException is raised, e.g.
            ' while the file is still held open. Other exceptions propagate.
            While True
                Try
                    FIHps.Delete()
                Catch eio As IOException
                    Threading.Thread.Sleep(100)
                    Continue While
                End Try
                Exit While
            End While

            While True
                Try
                    DateiInfoFür_Dokument.Delete()
                Catch eio As IOException
                    Threading.Thread.Sleep(100)
                    Continue While
                End Try
                Exit While
            End While

            FIHps = Nothing
            DateiInfoFür_Dokument = Nothing

            Return True
        End Function
#End Region

        ''' <summary>
        ''' Ließt die wichtigsten Standartwerte aus der hps-Datei aus
        ''' </summary>
        ''' <param name="Pfad">Verzeichnis</param>
        ''' <param name="FileName">DateiName</param>
        ''' <returns>gibt ein Array(5) mit dem Scannernamen(0) und den Menutags(1-2) zurück</returns>
        Public Function ReadHPS(ByVal Pfad As String, ByVal FileName As String) As String()
            'Prüfen, ob Datei vorhanden ist
            If (Not File.Exists(FileName)) Then
                Return Nothing
            End If

            'Initiieren des Rückgabewertes
            Dim Retrn(5) As String

            'Einlesen der Datei
            Dim sr As StreamReader
            sr = New StreamReader(FileName)

            ' Split replaces this array. A value containing "=" keeps only the part before the
            ' next "=", e.g. "a=b=c" gives the value "b".
            Dim Ausgabe(2) As String

            While (sr.Peek() <> -1) 'Datei wird gelsen bis zum letzten Zeichen, die DAtei wird zeilenweise gelesen
                Ausgabe(0) = sr.ReadLine 'Hier wird eine Zeile in Ausgabe eingelesen
                Ausgabe = Ausgabe(0).Split("=") 'Hier wird die Zeile in 2 Teile Unterteilt, 1. Teil enthällt den Namen des Tags, 2. den Wert

                Ausgabe(0) = StringSäubern(Ausgabe(0)) 'Überflüssige Zeichen werden gelöscht
                ' Lines without "=" are skipped, and a later line with the same key overwrites the
                ' earlier value.
                If Ausgabe.Length > 1 Then
                    Ausgabe(1) = StringSäubern(Ausgabe(1))
                    ' Example: "MenuTagAnswer0 = Invoice" stores "Invoice" in slot 1. Slots 3 to 5
                    ' always stay Nothing.
                    Select Case Ausgabe(0)
                        Case "NumberOfMenuTags"
                        Case "MenuTagAnswer0"
                            Retrn(1) = Ausgabe(1)
                        Case "MenuTagAnswer1"
                            Retrn(2) = Ausgabe(1)
                        Case "ScannerModelName"
                            Retrn(0) = Ausgabe(1)
                    End Select
                End If

            End While

            ' Schließen der geöffneten Dateien
            sr.Close()

            Return Retrn
        End Function

        'Räumt Leerzeichen weg
        Private Function StringSäubern(ByVal Daten As String) As String
            ' Only spaces are trimmed; tabs remain part of the key or value.
            Daten = Daten.TrimEnd(" ")
            Daten = Daten.TrimStart(" ")
            Return Daten
        End Function

        ''' <summary>
        ''' Liest alle Werte aus der HPF-Datei aus
        ''' </summary>
        ''' <param name="Pfad">Verzeichnis</param>
        ''' <param name="Filename">DateiName</param>
        ''' <returns>String-Array[6] Alle Daten</returns>
        Public Function ReadHPF(ByVal Pfad As String, ByVal Filename As String) As String()
            'Initiieren des Rückgabewertes
            Dim Retrn(5) As String
            'Prüfen ob Datei vorhanden ist

            If Not File.Exists(Filename) Then
                Return Nothing
            End If

            Dim sr As StreamReader      'Zum auslesen
            Dim Ausgabe As String       'Zwischenspeicher

            sr = New StreamReader(Filename)

            While (sr.Peek() <> -1)
                Ausgabe = sr.ReadLine

                If Ausgabe.Length > 1 Then
                    Select Case Ausgabe.Split(" "c)(0)
                        Case "##UserName"
                            Retrn(0) = "@@own " & Ausgabe.Replace("##UserName ", "")
                        Case "##Filename"
                            Retrn(1) = "@@Image " & Ausgabe.Replace("##Filename ", "")
                        Case "##dial"
                            Retrn(2) = "@@Nummer " & Ausgabe.Replace("##dial ", "")
                        Case "##description"
                            Retrn(3) = "@@Subject " & Ausgabe.Replace("##description ", "")
                    End Select

                End If

            End While

            sr.Close()

            Return Retrn

        End Function

        ''' <summary>
        ''' Generiert eine Tobit Faxdatei und verschiebt die bmp's für das Fax ins API Verzeichnis 
        ''' </summary>
        ''' <param name="Apiverzeichnis"></param>
        ''' <param name="DateiName"></param>
        ''' <param name="Userlist"></param>
        ''' <param name="UserHold"></param>
        ''' <param name="Log"></param>
        ''' <remarks>Rundfaxfähig</remarks>
        Public Sub KickFaxToTobit(ByVal Apiverzeichnis As String, ByVal DateiName As String, ByVal Userlist As UserListe, ByVal UserHold As Boolean, ByVal Log As Object)
            ' Every exception ends here as a log entry. Log is late bound and must offer
            ' Items.Insert, such as a list box, and the newest entry goes to the top.
            Try
                Dim HPFInfo As List(Of String)
                Dim WorkVerzeichniss As String = My.Computer.FileSystem.GetFileInfo(DateiName).DirectoryName & "\"
                Dim Bildname As String
                Dim SeitenAnzahl As Integer

                'HPF- Datei einlesen
                HPFInfo = GetHPFInfo(DateiName)

                Bildname = WorkVerzeichniss & HPFInfo(2)
                ' Rejects image names that lead outside the job directory, e.g. "..\x.tif", before
                ' the image is converted or deleted.
                If Not Path.GetFullPath(Bildname).StartsWith(Path.GetFullPath(WorkVerzeichniss), StringComparison.OrdinalIgnoreCase) Then
                    Throw New Exception("Ungültiger Bilddateiname in " & DateiName & " - " & HPFInfo(2))
                End If

                'Bilder verschieben
                SeitenAnzahl = ConvertTiffToBmp(Bildname, Apiverzeichnis)

                'Tobit Fax anlegen
                CreateTobitFax(HPFInfo, Apiverzeichnis, DateiName, UserHold, SeitenAnzahl, Userlist)

                'Datei löschen
                My.Computer.FileSystem.DeleteFile(DateiName)
                ' An error in the conversion or the fax file skips both deletions, so the job files
                ' stay in place.
                My.Computer.FileSystem.DeleteFile(Bildname)

                ' More than four entries means more than one dialled number, which is logged as a
                ' broadcast.
                If HPFInfo.Count > 4 Then
                    Log.Items.Insert(0, Now & " - Faxrundsendung versendet von " & HPFInfo(1))
                Else
                    Log.Items.Insert(0, Now & " - Fax versendet von " & HPFInfo(1))
                End If

            Catch ex As Exception
                Log.Items.Insert(0, Now & " - " & ex.Message)
            End Try
        End Sub


        Private Sub CreateTobitFax(ByVal HPfInfo As List(Of String), ByVal ApiVerzeichnis As String, ByVal DateiName As String, ByVal UserHold As Boolean, ByVal SeitenAnzahl As Integer, ByVal Users As UserListe)
            Dim sw As StreamWriter = Nothing
            Dim Faxdateiname As String = Nothing
            Try
                ' The fax file takes the .hpf base name without extension and is written directly
                ' into the API directory, which must end with a backslash.
                Faxdateiname = My.Computer.FileSystem.GetFileInfo(DateiName).Name.Replace(".hpf", "")
                Faxdateiname = Faxdateiname.Replace(".HPF", "")
                sw = New StreamWriter(ApiVerzeichnis & Faxdateiname)                 'Zum speichern, damit  nicht 2 mal auf die Festplatte zugegriffen werden muss
                'Faxdatei anlegen

                'Kopfdaten
                sw.WriteLine("@@DataFormat Fax")
                sw.WriteLine("@@Subject " & "Fax von " & HPfInfo(0))
                'Rundsendungen
                'Einsetzen der Tobit Namen
                HPfInfo(1) = HPfInfo(1).Replace("HP_SCANNER-", "")
                ' A printer user name that equals an entry's HPUser becomes its server name, e.g.
                ' "HP_SCANNER-scan1" with scan1 mapped to "Sales" becomes "Sales".
                For i = 0 To Users.Liste.Count - 1
                    If HPfInfo(1) = Users.Liste(i).HPUser Then HPfInfo(1) = Users.Liste(i).Name
                Next

                sw.WriteLine("@@Owner " & HPfInfo(1)) 'Einsetzen der Tobit Namen
                sw.WriteLine("@@Userhold " & IIf(UserHold, "Ja", "Nein"))
                ' Index 3 onwards holds the dialled numbers. Several numbers are written as a
                ' number list, a single one as one number.
                For i = 3 To HPfInfo.Count - 1
                    If HPfInfo.Count > 4 Then sw.WriteLine("@@NUMMERNLISTE " & HPfInfo(i)) Else sw.WriteLine("@@NUMMER " & HPfInfo(i))

                Next

                'Bilddateien
                HPfInfo(2) = HPfInfo(2).Replace(".tif", "")
                HPfInfo(2) = HPfInfo(2).Replace(".TIF", "")
                ' Page names must match ConvertTiffToBmp: the base name plus ".00" and the page
                ' number, e.g. fax.tif with 3 pages gives fax.001 to fax.003, and page 12 gives
                ' fax.0012.
                For i = 1 To SeitenAnzahl
                    sw.WriteLine("@@APIImage " & ApiVerzeichnis & HPfInfo(2) & ".00" & i.ToString & " DEL")
                    sw.WriteLine("@@EOP")
                Next

                sw.Close()

            Catch ex As Exception
                ' A half-written fax file is closed and removed so that it is never sent, and the
                ' error goes to the caller, which then keeps the job files.
                If sw IsNot Nothing Then
                    sw.Close()
                    File.Delete(ApiVerzeichnis & Faxdateiname)
                End If
                Throw
            End Try
        End Sub

        'lädt alle benötigten Dateien aus der HPF
        Private Function GetHPFInfo(ByVal HPFDateiName As String) As List(Of String)
            ' Callers read index 0 as the scanner name, 1 as the user, 2 as the image file and 3
            ' onwards as dialled numbers. The Insert positions give this layout only when the
            ' ScannerName, UserName and Filename lines come in that order before the dial lines.
            Dim HPFInfo As New List(Of String)
            Dim sr As StreamReader      'Zum auslesen
            Dim ausgabe As String    'Zwischenspeicher
            sr = New StreamReader(HPFDateiName)

            While (sr.Peek() <> -1)
                ausgabe = sr.ReadLine

                ' Each tag must start the line. "##ScannerName" is removed without the following
                ' space.
                Select Case ausgabe.IndexOf("##UserName")
                    Case 0
                        HPFInfo.Insert(1, ausgabe.Replace("##UserName ", ""))
                    Case Else
                        Select Case ausgabe.IndexOf("##Filename")
                            Case 0
                                HPFInfo.Insert(2, ausgabe.Replace("##Filename ", ""))
                            Case Else
                                Select Case ausgabe.IndexOf("##dial")
                                    Case 0
                                        HPFInfo.Add(ausgabe.Replace("##dial ", ""))
                                    Case Else
                                        Select Case ausgabe.IndexOf("##ScannerName")
                                            Case 0
                                                HPFInfo.Insert(0, ausgabe.Replace("##ScannerName", ""))
                                        End Select
                                End Select
                        End Select
                End Select
            End While

            sr.Close()
            sr.Dispose()
            Return HPFInfo
        End Function

        ''' <summary>
        ''' Writes each page as a BMP into ApiPfad and returns the page count. ApiPfad must end with
        ''' a backslash.
        ''' </summary>
        Public Function ConvertTiffToBmp(ByVal QuellFilename As String, ByVal ApiPfad As String) As Integer
            'Einlesen Datei
            Dim Fs As FileStream = File.Open(QuellFilename, FileMode.Open, FileAccess.Read)
            Dim tif As Bitmap = Nothing
            Try
                ' The stream stays open while the bitmap is used, since GDI+ reads frames from it
                ' on demand.
                tif = Bitmap.FromStream(Fs, False)

                'Für die Fax_MFD muss für jede Seite ein Datei angelegt werden Hold zeigt die letzte verfügbare Seite an anzhl hold/event. mit vorlage laden einlesen
                Dim intCount As Integer = 1
                If tif.GetFrameCount(FrameDimension.Page) > 1 Then
                    ' After the loop intCount equals the frame count, e.g. 3 frames write .001 to
                    ' .003 and return 3.
                    For intCount = 0 To tif.GetFrameCount(FrameDimension.Page) - 1
                        tif.SelectActiveFrame(FrameDimension.Page, intCount)
                        Dim tifname As String = My.Computer.FileSystem.GetFileInfo(QuellFilename).Name.Replace(".tif", "")
                        tifname = tifname.Replace(".TIF", "")
                        tif.Save(ApiPfad & tifname & ".00" & (intCount + 1), ImageFormat.Bmp)
                    Next
                Else
                    Dim tifname As String = My.Computer.FileSystem.GetFileInfo(QuellFilename).Name.Replace(".tif", "")
                    tifname = tifname.Replace(".TIF", "")
                    tif.Save(ApiPfad & tifname & ".00" & intCount, ImageFormat.Bmp)
                End If

                Fs.Close()
                Fs.Dispose()
                tif.Dispose()

                Return intCount
            Catch ex As Exception
                ' Wraps the error with the file name, and the source file stays untouched.
                If tif IsNot Nothing Then tif.Dispose()
                If Not Fs Is Nothing Then
                    Fs.Close()
                    Fs.Dispose()
                    Throw New Exception("Bilddatei konnte nicht Convertiert werden - " & QuellFilename, ex)
                End If
            End Try
        End Function

    End Class
End Namespace

''' <summary>
''' Maps printer user names (HPUser) to server names, kept as UserListe.xml in the application
''' directory.
''' </summary>
Public Class UserListe
    Structure UserDaten
        Dim Name As String
        Dim HPUser As String
        Dim Email As String
    End Structure

    Public Liste As List(Of UserDaten) = New List(Of UserDaten)

    Public Sub Save()
        Dim x As New XmlSerializer(GetType(UserListe))
        Dim sw As New StreamWriter(My.Application.Info.DirectoryPath & "\" & "UserListe.xml")
        x.Serialize(sw, Me)
        sw.Close()
    End Sub

    ''' <summary>
    ''' Returns a new instance read from the file and leaves this one unchanged. It throws if
    ''' the file does not exist.
    ''' </summary>
    Public Function Loading() As UserListe
        Dim x As New XmlSerializer(GetType(UserListe))
        Dim sr As New StreamReader(My.Application.Info.DirectoryPath & "\" & "UserListe.xml")
        Try
            Loading = CType(x.Deserialize(sr), UserListe)
        Finally
            sr.Close()
        End Try
    End Function

    ''' <summary>
    ''' Add User to Collection
    ''' </summary>
    ''' <param name="Name"></param>
    ''' <param name="HPUser"></param>
    ''' <param name="Email"></param>
    Public Sub Add(ByVal Name As String, ByVal HPUser As String, ByVal Email As String)
        ' Names are unique ignoring case. HPUser and Email are not checked for duplicates.
        For i = 0 To Liste.Count - 1
            If Name.ToLower = Liste.Item(i).Name.ToLower Then
                Throw New Exception("Benutzer konnte nicht angelegt werden, da er schon vorhanden ist.")
            End If
        Next

        Dim NewUser As New UserDaten()
        NewUser.Name = Name
        NewUser.HPUser = HPUser
        NewUser.Email = Email
        Liste.Add(NewUser)
    End Sub

    Public Function Remove(ByVal Name As String, ByVal HPUser As String, ByVal Email As String) As Boolean
        Dim Del As UserDaten
        Del.Name = Name
        Del.HPUser = HPUser
        Del.Email = Email
        ' Structure equality compares all three fields exactly, case included.
        Return Me.Liste.Remove(Del)
    End Function

    Public Function Remove(ByVal Name As String) As Boolean
        For Each nm As UserDaten In Me.Liste
            If nm.Name.ToLower = Name.ToLower Then
                ' Returns straight after removing, so the loop never continues over the
                ' changed list. Only the first match is removed.
                Return Me.Liste.Remove(nm)
            End If
        Next
        Return False
    End Function


End Class
