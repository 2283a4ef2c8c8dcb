''' <summary>
''' Settings of a run, set by the host program before it calls a job.
''' </summary>
Public Class cConfig
    Public Property SplioFTPServer As String
    Public Property SplioFTPPort As Integer = 22
    Public Property SplioFTPUser As String
    Public Property SplioFTPPassword As String
    ''' <summary>The OpenSSH known_hosts file that must hold the SFTP server's host key.</summary>
    Public Property SplioFTPKnownHostsFile As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".ssh", "known_hosts")
    Public Property SplioFTPUploadDirectory As String
    Public Property SplioFTPOptOutDir As String
    Public Property SplioFTPDownloadDirectory As String
    Public Property idMagWeb As Integer = 259
    Public Property DaysToGenerate As Integer
    Public Property GenerateAllFidel As Boolean
    Public Property FTPDoTransfer As Boolean

    Private _headers As List(Of HeaderConfig)
    ''' <summary>
    ''' def.DefaultHeaders unless set. Read when asked, since module def creates gConfig before
    ''' DefaultHeaders.
    ''' </summary>
    Public Property headers As List(Of HeaderConfig)
        Get
            Return If(_headers, DefaultHeaders)
        End Get
        Set(value As List(Of HeaderConfig))
            _headers = value
        End Set
    End Property
End Class

''' <summary>
''' One export layout: the file's header line and the Syvoza fields written in its columns.
''' </summary>
Public Class HeaderConfig
    Public Property OutputType As OutputFileType
    Public Property SyvozaFields As String
    Public Property FileHeader As String
End Class
