' Stand-in for the commercial component EnterpriseDT.Net.Ftp (SecureFTPConnection): the members this
' project calls, handing the SFTP work on to SSH.NET. Remote paths that are not absolute are taken
' from the user's home directory; ServerDirectory is the folder that DownloadMultiple reads.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Renci.SshNet

Public Enum FileTransferProtocol
    SFTP
End Enum

Public Enum SecureFTPServerValidationType
    None
    ''' <summary>The server's host key must stand in KnownHostsFile.</summary>
    Automatic
End Enum

Public Class SecureFTPConnection
    Implements IDisposable

    Private client As SftpClient

    ''' <summary>The vendor's licensing of its own component: kept as set, nothing checks it here.</summary>
    Public Property LicenseOwner As String
    Public Property LicenseKey As String
    Public Property Protocol As FileTransferProtocol
    Public Property ServerValidation As SecureFTPServerValidationType
    Public Property ServerAddress As String
    Public Property ServerPort As Integer = 22
    Public Property UserName As String
    Public Property Password As String
    ''' <summary>Milliseconds.</summary>
    Public Property Timeout As Integer
    Public Property ServerDirectory As String = "."
    ''' <summary>An OpenSSH known_hosts file: "hosts keytype key" lines, a host named "[host]:port"
    ''' off port 22, plain or hashed ("|1|salt|hash").</summary>
    Public Property KnownHostsFile As String

    Public Sub Connect()
        client = New SftpClient(ServerAddress, ServerPort, UserName, Password)
        If Timeout > 0 Then client.ConnectionInfo.Timeout = TimeSpan.FromMilliseconds(Timeout)
        If ServerValidation = SecureFTPServerValidationType.Automatic Then
            AddHandler client.HostKeyReceived, Sub(sender, e) e.CanTrust = IsKnownHost(e.HostKeyName, Convert.ToBase64String(e.HostKey))
        End If
        client.Connect()
    End Sub

    ''' <summary>Whether a line of KnownHostsFile gives this server this key.</summary>
    Private Function IsKnownHost(keyType As String, key As String) As Boolean
        If Not File.Exists(KnownHostsFile) Then Return False
        Dim host = If(ServerPort = 22, ServerAddress, $"[{ServerAddress}]:{ServerPort}").ToLowerInvariant
        For Each line In File.ReadLines(KnownHostsFile)
            Dim f = line.Split({" "c, vbTab(0)}, StringSplitOptions.RemoveEmptyEntries)
            If f.Length >= 3 AndAlso f(1) = keyType AndAlso f(2) = key AndAlso f(0).Split(","c).Any(Function(h) HostMatches(h, host)) Then Return True
        Next
        Return False
    End Function

    Private Shared Function HostMatches(name As String, host As String) As Boolean
        If Not name.StartsWith("|1|") Then Return name.ToLowerInvariant = host
        Dim salted = name.Split("|"c)
        Using hmac As New HMACSHA1(Convert.FromBase64String(salted(2)))
            Return Convert.ToBase64String(hmac.ComputeHash(Encoding.ASCII.GetBytes(host))) = salted(3)
        End Using
    End Function

    Public ReadOnly Property IsConnected As Boolean
        Get
            Return client IsNot Nothing AndAlso client.IsConnected
        End Get
    End Property

    Public Function Exists(remoteFile As String) As Boolean
        Return client.Exists(remoteFile)
    End Function

    Public Sub DeleteFile(remoteFile As String)
        client.DeleteFile(remoteFile)
    End Sub

    Public Sub UploadFile(localPath As String, remoteFile As String)
        Using input = File.OpenRead(localPath)
            client.UploadFile(input, remoteFile, True)
        End Using
    End Sub

    ''' <summary>Downloads every file of ServerDirectory whose name matches the wildcard into localDir.</summary>
    Public Sub DownloadMultiple(localDir As String, wildcard As String)
        For Each f In client.ListDirectory(ServerDirectory)
            If f.IsRegularFile AndAlso f.Name Like wildcard Then
                Using output = File.Create(Path.Combine(localDir, f.Name))
                    client.DownloadFile(f.FullName, output)
                End Using
            End If
        Next
    End Sub

    Public Sub RenameFile(fromFile As String, toFile As String)
        client.RenameFile(fromFile, toFile)
    End Sub

    Public Sub Close()
        client.Disconnect()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If client IsNot Nothing Then client.Dispose()
    End Sub
End Class
