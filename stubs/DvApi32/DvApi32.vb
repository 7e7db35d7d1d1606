' Stand-in for the David server's API (DvApi32), which can't be had here; a real build references
' Tobit's DvApi32 interop assembly instead. It holds only the members that Tobit.AddDokument calls
' and keeps the archives as folders on disk: the root archive is the folder named by the
' environment variable DVAPI32_ROOT, or the folder DvApi32 in the current directory when that is
' unset, and each archive below it is a subfolder.

Public Enum DvArchiveTypes
    adArchive
End Enum

Public Enum DvItemTypes
    diDocument
End Enum

Public Interface IApplication
    Function Logon(ByVal Server As String, ByVal Archive As String, ByVal User As String, ByVal Password As String, ByVal Options As String, ByVal Method As String) As Account
End Interface

''' <summary>
''' Created by CreateObject("DVOBJAPILib.DvISEApi").
''' </summary>
<ProgId("DVOBJAPILib.DvISEApi")>
Public Class DvISEApi
    Implements IApplication

    Public Function Logon(ByVal Server As String, ByVal Archive As String, ByVal User As String, ByVal Password As String, ByVal Options As String, ByVal Method As String) As Account Implements IApplication.Logon
        Return New Account()
    End Function
End Class

Public Class Account
    ''' <summary>
    ''' Gives the root archive, creating its folder when missing.
    ''' </summary>
    Public Function GetSpecialArchive(ByVal Type As DvArchiveTypes) As Archive
        Dim Root As String = Environment.GetEnvironmentVariable("DVAPI32_ROOT")
        If String.IsNullOrEmpty(Root) Then Root = "DvApi32"
        Return New Archive(Directory.CreateDirectory(Root).FullName)
    End Function

    ''' <summary>
    ''' Gives the archive at FullPath and throws when there is none.
    ''' </summary>
    Public Function GetArchive(ByVal FullPath As String) As Archive
        FullPath = FullPath.Replace("\"c, Path.DirectorySeparatorChar)
        If Not Directory.Exists(FullPath) Then Throw New DirectoryNotFoundException("Archiv nicht gefunden: " & FullPath)
        Return New Archive(FullPath)
    End Function

    Public Sub Logoff()
    End Sub
End Class

Public Class Archive
    Public ReadOnly FullPath As String

    Friend Sub New(ByVal FullPath As String)
        Me.FullPath = FullPath
    End Sub

    ''' <summary>
    ''' Creates the archive named by the text before "{", e.g. "MFP4David{MFP4David}" gives MFP4David.
    ''' </summary>
    Public Function CreateArchive(ByVal Name As String) As Archive
        Return New Archive(Directory.CreateDirectory(Path.Combine(FullPath, Name.Split("{"c)(0))).FullName)
    End Function

    Public Function CreateArchiveEntry(ByVal Type As DvItemTypes) As MessageItem2
        Return New MessageItem2(FullPath)
    End Function
End Class

Public Class MessageItem2
    Private ReadOnly ArchivPfad As String
    Private ReadOnly Felder As New Dictionary(Of String, Field)
    Public ReadOnly Attachments As New List(Of String)

    Friend Sub New(ByVal ArchivPfad As String)
        Me.ArchivPfad = ArchivPfad
    End Sub

    Public ReadOnly Property Fields(ByVal Name As String) As Field
        Get
            If Not Felder.ContainsKey(Name) Then Felder.Add(Name, New Field())
            Return Felder(Name)
        End Get
    End Property

    ''' <summary>
    ''' Writes the entry as the next numbered folder of its archive (1, 2, ...): Fields.txt with a
    ''' line "Name=Value" per field, beside a copy of each attached file.
    ''' </summary>
    Public Sub Save()
        Dim Nr As Integer = 1
        While Directory.Exists(Path.Combine(ArchivPfad, Nr.ToString))
            Nr += 1
        End While
        Dim Ordner As String = Directory.CreateDirectory(Path.Combine(ArchivPfad, Nr.ToString)).FullName
        File.WriteAllLines(Path.Combine(Ordner, "Fields.txt"), Felder.Select(Function(F) F.Key & "=" & CStr(F.Value.Value)))
        For Each Anhang As String In Attachments
            Anhang = Anhang.Replace("\"c, Path.DirectorySeparatorChar)
            File.Copy(Anhang, Path.Combine(Ordner, Path.GetFileName(Anhang)))
        Next
    End Sub
End Class

Public Class Field
    Public Value As Object
End Class
