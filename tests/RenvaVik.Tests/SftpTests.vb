' SplioFTP against the sshd.
<Collection("sftp")>
Public Class SftpTests
    ''' <summary>
    ''' This receives the message each SplioFTP call reports.
    ''' </summary>
    Private result As String = ""

    ''' <summary>
    ''' Resetting gConfig per test undoes the password and known_hosts changes made below.
    ''' </summary>
    Public Sub New(sshd As Sshd)
        StartSftp(sshd)
    End Sub

    <Fact>
    Public Sub UploadSendsEachFileAndReplacesOneAlreadyThere()
        ' The server already holds an old a.csv that the upload must overwrite.
        PutFile("upload/a.csv", "old")
        Assert.True(SplioFTP.Upload(New List(Of String) From {LocalFile("a.csv", "new"), LocalFile("b.csv", "b")}, "upload", result))
        Assert.Equal({"new", "b"}, {File.ReadAllText(Home & "/upload/a.csv"), File.ReadAllText(Home & "/upload/b.csv")})
    End Sub

    <Fact>
    Public Sub DownloadFilesFetchesOnlyTheMatchingFiles()
        PutFile("optout/blacklist_valtavia_1.csv", "x")
        PutFile("optout/other.csv", "y")
        ' The folder already holds kept.txt, which shows the download leaves existing local files
        ' in place.
        Dim local = Path.GetDirectoryName(LocalFile("kept.txt", ""))
        ' Only names matching the wildcard are fetched; other.csv stays on the server.
        Assert.True(SplioFTP.DownloadFiles(local, "optout", "blacklist_valtavia_*.csv", result))
        Assert.Equal({"blacklist_valtavia_1.csv", "kept.txt"}, Directory.GetFiles(local).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        Assert.Contains("1 fichier(s) reçu", result)
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheFile()
        PutFile("optout/a.csv", "x")
        ' Delete takes the file name and the remote folder separately, while Move takes both paths
        ' from the home.
        Assert.True(SplioFTP.Delete("a.csv", "optout", result))
        Assert.False(File.Exists(Home & "/optout/a.csv"))
    End Sub

    <Fact>
    Public Sub MoveRenamesTheFile()
        PutFile("download/a.csv", "x")
        Assert.True(SplioFTP.Move("download/a.csv", "download/archives/a.csv", result))
        Assert.Equal({False, True}, {File.Exists(Home & "/download/a.csv"), File.Exists(Home & "/download/archives/a.csv")})
    End Sub

    <Fact>
    Public Sub ARefusedLoginGivesFalseAndTheError()
        ' A wrong password makes the call return False. The SSH.NET authentication error goes into
        ' result, and nothing is sent.
        gConfig.SplioFTPPassword = "wrong"
        Assert.False(SplioFTP.Upload(LocalFile("a.csv", "x"), "upload", result))
        Assert.Contains("Erreur : Renci.SshNet.Common.SshAuthenticationException: Permission denied", result)
        Assert.False(File.Exists(Home & "/upload/a.csv"))
    End Sub

    <Fact>
    Public Sub AServerWhoseKeyIsNotKnownIsRefused()
        ' An empty known_hosts means the sshd's host key is unknown, so the connection is refused
        ' before anything is uploaded.
        gConfig.SplioFTPKnownHostsFile = LocalFile("known_hosts", "")
        Assert.False(SplioFTP.Upload(LocalFile("a.csv", "x"), "upload", result))
        Assert.False(File.Exists(Home & "/upload/a.csv"))
    End Sub
End Class
