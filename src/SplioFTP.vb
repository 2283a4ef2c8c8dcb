Imports EnterpriseDT.Net.Ftp
Imports System.IO

Public Class SplioFTP

    ''' <summary>
    ''' Wraps the single path in a one-item list, so one file goes through the same connect, replace
    ''' and logging steps as a batch.
    ''' </summary>
    Public Shared Function Upload(fullFileName As String, FTPDir As String, ByRef result As String) As Boolean
        Return Upload(New List(Of String) From {fullFileName}, FTPDir, result)
    End Function

    ''' <summary>
    ''' Opens one SFTP session for the whole list and uploads each local file into FTPDir under its
    ''' own file name. It returns True only if every file in the list was sent, and it appends one
    ''' line per file to result.
    ''' </summary>
    Public Shared Function Upload(fileList As List(Of String), FTPDir As String, ByRef result As String) As Boolean

        Using client As New SecureFTPConnection() With {.LicenseOwner = "ValriRio",
                                                        .LicenseKey = "YOUR-LICENSE-KEY"}

            ' Every method here builds its own connection from the same gConfig settings, and the
            ' connection is closed in Finally whatever the outcome.
            client.Protocol = FileTransferProtocol.SFTP
            client.ServerValidation = SecureFTPServerValidationType.Automatic
            client.KnownHostsFile = gConfig.SplioFTPKnownHostsFile
            client.ServerAddress = gConfig.SplioFTPServer
            client.ServerPort = gConfig.SplioFTPPort
            client.UserName = gConfig.SplioFTPUser
            client.Password = gConfig.SplioFTPPassword

            ' The timeout is in milliseconds, so this allows five seconds.
            client.Timeout = 5000
            ' This is declared outside the loop so the Catch can name the file being processed. It
            ' stays empty if Connect itself fails.
            Dim fileName As String = ""

            Try
                ' Connect
                Call client.Connect()

                For Each fullFileName As String In fileList
                    fileName = Path.GetFileName(fullFileName)
                    Dim FTPFullFilename As String = String.Format("{0}/{1}", FTPDir, fileName)

                    ' Si le fichier existe, on le supprime.
                    If client.Exists(FTPFullFilename) Then
                        client.DeleteFile(FTPFullFilename)
                    End If

                    ' Je dépose un fichier sur le serveur FTP
                    client.UploadFile(fullFileName, FTPFullFilename)
                    ' Lines for files already sent stay in result even if a later file fails, so
                    ' the log shows how far a batch got.
                    result &= String.Format("{0} - Transfert de {1}: OK", Now, fileName) & vbCrLf & vbCrLf
                Next

                Return True

            Catch ex As Exception
                ' ex is formatted whole, so the entry includes the exception type and stack trace,
                ' not only its message.
                result &= String.Format("{0} - Transfert de {1} - Erreur : {2}", Now, fileName, ex) & vbCrLf
                Return False
            Finally
                ' Close the connection
                If client.IsConnected Then client.Close()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Downloads every file in FTPDir that matches FTPWildcard into localDir, and reports how many
    ''' files were added there.
    ''' </summary>
    Public Shared Function DownloadFiles(localDir As String, FTPDir As String, FTPWildcard As String, ByRef result As String) As Boolean

        Using client As New SecureFTPConnection() With {.LicenseOwner = "ValriRio",
                                                        .LicenseKey = "YOUR-LICENSE-KEY"}

            client.Protocol = FileTransferProtocol.SFTP
            client.ServerValidation = SecureFTPServerValidationType.Automatic
            client.KnownHostsFile = gConfig.SplioFTPKnownHostsFile
            client.ServerAddress = gConfig.SplioFTPServer
            client.ServerPort = gConfig.SplioFTPPort
            client.UserName = gConfig.SplioFTPUser
            client.Password = gConfig.SplioFTPPassword
            ' Setting the remote working directory makes DownloadMultiple match the wildcard
            ' within FTPDir.
            client.ServerDirectory = FTPDir
            client.Timeout = 5000

            Try
                ' Connect
                Call client.Connect()
                ' The received number is the growth of localDir rather than a count from the
                ' transfer: 12 files before and 15 after reports 3.
                Dim nbrFiles As Integer = Directory.EnumerateFiles(localDir).Count

                client.DownloadMultiple(localDir, FTPWildcard)
                Dim nbrFilesAfter As Integer = Directory.EnumerateFiles(localDir).Count
                result &= String.Format("{0} - {1} fichier(s) reçu", Now, nbrFilesAfter - nbrFiles) & vbCrLf & vbCrLf
                Return True

            Catch ex As Exception
                result &= String.Format("{0} - Erreur de téléchargement: {1}", Now, ex) & vbCrLf
                Return False
            Finally
                ' Close the connection
                If client.IsConnected Then client.Close()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Deletes one remote file. result is written only on failure, so a success leaves it
    ''' unchanged.
    ''' </summary>
    Public Shared Function Delete(fileName As String, FTPDir As String, ByRef result As String) As Boolean

        Using client As New SecureFTPConnection() With {.LicenseOwner = "ValriRio",
                                                        .LicenseKey = "YOUR-LICENSE-KEY"}

            client.Protocol = FileTransferProtocol.SFTP
            client.ServerValidation = SecureFTPServerValidationType.Automatic
            client.KnownHostsFile = gConfig.SplioFTPKnownHostsFile
            client.ServerAddress = gConfig.SplioFTPServer
            client.ServerPort = gConfig.SplioFTPPort
            client.UserName = gConfig.SplioFTPUser
            client.Password = gConfig.SplioFTPPassword
            client.ServerDirectory = FTPDir
            client.Timeout = 5000

            Try
                ' On Windows, Path.Combine joins with a backslash, so backslashes are turned into
                ' slashes: /in and a.csv give /in/a.csv. This is built before Connect, so a bad
                ' argument fails without opening a session.
                Dim FtpFileName As String = Path.Combine(FTPDir, fileName).Replace("\", "/")
                ' Connect
                Call client.Connect()
                client.DeleteFile(FtpFileName)
                Return True

            Catch ex As Exception
                result &= String.Format("{0} - {1} - Erreur lors de la suppression du fichier: {2}", Now, fileName, ex) & vbCrLf
                Return False
            Finally
                ' Close the connection
                If client.IsConnected Then client.Close()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Renames a remote file, which moves it when the destination is in another directory. Both
    ''' paths are used exactly as given, because no ServerDirectory is set here.
    ''' </summary>
    Public Shared Function Move(SourceFTPFilename As String, DestinationFTPFilename As String, ByRef result As String) As Boolean

        Using client As New SecureFTPConnection() With {.LicenseOwner = "ValriRio",
                                                        .LicenseKey = "YOUR-LICENSE-KEY"}

            client.Protocol = FileTransferProtocol.SFTP
            client.ServerValidation = SecureFTPServerValidationType.Automatic
            client.KnownHostsFile = gConfig.SplioFTPKnownHostsFile
            client.ServerAddress = gConfig.SplioFTPServer
            client.ServerPort = gConfig.SplioFTPPort
            client.UserName = gConfig.SplioFTPUser
            client.Password = gConfig.SplioFTPPassword
            client.Timeout = 5000

            Try
                ' Connect
                Call client.Connect()
                client.RenameFile(SourceFTPFilename, DestinationFTPFilename)
                Return True

            Catch ex As Exception
                ' This assigns rather than appends, so any earlier text in result is replaced. The
                ' entry also starts with the source path instead of a timestamp.
                result = String.Format("{0} - Erreur lors du déplacement du fichier: {1}", SourceFTPFilename, ex)
                Return False
            Finally
                ' Close the connection
                If client.IsConnected Then client.Close()
            End Try
        End Using
    End Function

End Class
