' Stand-in for the commercial component EnterpriseDT.Net.Ftp (SecureFTPConnection): the members this
' project calls, handing the SFTP work on to SSH.NET. Remote paths that are not absolute are taken
' from the user's home directory; ServerDirectory is the folder that DownloadMultiple reads.
Imports System.IO
Imports Renci.SshNet

Public Enum FileTransferProtocol
    SFTP
End Enum

Public Enum SecureFTPServerValidationType
    None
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

    Public Sub Connect()
        client = New SftpClient(ServerAddress, ServerPort, UserName, Password)
        If Timeout > 0 Then client.ConnectionInfo.Timeout = TimeSpan.FromMilliseconds(Timeout)
        client.Connect()
    End Sub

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
