Imports Migrate

''' <summary>
''' Runs Engine.Migrate as the example does, on archives written into a temporary folder, and reads
''' the destination folders and the logs.
''' </summary>
Public Class MigrateTests
    Implements IDisposable

    Private ReadOnly Root As String = IO.Path.Combine(IO.Path.GetTempPath(), "migrate-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly Destination As String = IO.Path.Combine(Root, "Kerio", "Mail")
    Private ReadOnly LogFile As String = IO.Path.Combine(Root, "migrate")

    ''' <summary>
    ''' Writes an archive folder below Root: each item as NN.eml, and archive.txt for a display type.
    ''' </summary>
    Private Function Archive(ByVal Folder As String, ByVal DisplayType As String, ByVal ParamArray Items As String()) As String
        Dim Path As String = IO.Path.Combine(Root, "David", Folder)
        IO.Directory.CreateDirectory(Path)
        If DisplayType <> "" Then IO.File.WriteAllText(IO.Path.Combine(Path, "archive.txt"), "DisplayType: " & DisplayType)
        For Index As Integer = 0 To Items.Length - 1
            IO.File.WriteAllText(IO.Path.Combine(Path, (Index + 1).ToString("00") & ".eml"), Items(Index))
        Next
        Return Path
    End Function

    Private Function Run(ByVal Source As String, ByVal Datentyp As Engine.Datentyp, Optional ByVal IncludeSubfolders As Boolean = False, Optional ByVal DemoMode As Boolean = False, Optional ByVal NoKerioFiles As Boolean = False) As Boolean
        Return New Engine().Migrate(Source, Destination, Datentyp, IncludeSubfolders, LogFile, DemoMode, NoKerioFiles)
    End Function

    Private Function Messages(Optional ByVal Folder As String = Nothing) As String()
        Return IO.Directory.GetFiles(IO.Path.Combine(If(Folder, Destination), "#msgs")).Select(AddressOf IO.Path.GetFileName).OrderBy(Function(Name) Name).ToArray
    End Function

    Private Shared Function Mail(ByVal Subject As String, Optional ByVal [To] As String = "team@example.com") As String
        Return "From: Anna <anna@example.com>" & vbLf & "To: " & [To] & vbLf & "Subject: " & Subject & vbLf & "StatusTime: 2026-03-01 10:00:00" & vbLf & vbLf & "Text" & vbLf
    End Function

    <Fact>
    Public Sub MailFolderMigratesIntoNumberedMessages()
        Assert.True(Run(Archive("Mail", "", Mail("Eins"), Mail("Zwei")), Engine.Datentyp.Mail))

        Assert.Equal({"00000001.eml", "00000002.eml"}, Messages())
        Assert.Contains("Subject: Zwei", IO.File.ReadAllText(IO.Path.Combine(Destination, "#msgs", "00000002.eml")))
        Assert.True(IO.File.Exists(IO.Path.Combine(Destination, "status.fld")))
        Assert.True(IO.Directory.Exists(IO.Path.Combine(Destination, "#assoc")))
        Assert.True(IO.File.Exists(IO.Path.Combine(Destination, "index.bad")))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If IO.Directory.Exists(Root) Then IO.Directory.Delete(Root, True)
    End Sub
End Class
