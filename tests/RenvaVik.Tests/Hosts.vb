' Starts what the jobs reach: the SQL Server stand-in, fresh for each test, and an sshd for the tests that
' reach the SFTP server, logged in to as the local user splio (setup.sh creates it).
Imports System.Net
Imports System.Net.Sockets

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module Hosts
    Public Const Home = "/home/splio"
    Private db As TdsServer

    ''' <summary>A fresh database with the schema and the seed, and gCxString pointing at it.</summary>
    Public Sub StartDatabase(seed As String)
        db?.Dispose()
        db = New TdsServer(0, Nothing, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Detail.sql"))
        db.Database.RunScript(seed)
        gCxString = $"Data Source=localhost,{db.Port};Initial Catalog=Detail;User ID=test;Password=test;Encrypt=False"
    End Sub

    ''' <summary>The first column of the statement's rows, joined by "|".</summary>
    Public Function Sql(statement As String) As String
        Return String.Join("|", db.Database.ExecuteBatch(statement, Nothing).Last.Rows.Select(Function(r) Convert.ToString(r(0), CultureInfo.InvariantCulture)))
    End Function

    ''' <summary>Empties the user's folders on the sshd and the local SplioData folder, and points
    ''' gConfig at the sshd.</summary>
    Public Sub StartSftp(sshd As Sshd)
        Run("bash", $"-c ""cd {Home} && rm -rf upload optout download && mkdir -p upload/archives optout/traite download/archives download/logs && chown -R splio: .""")
        Dim work = Path.Combine(Path.GetTempPath(), "SplioData")
        If Directory.Exists(work) Then Directory.Delete(work, True)
        gConfig = New cConfig With {.SplioFTPServer = "localhost", .SplioFTPPort = sshd.Port, .SplioFTPUser = "splio", .SplioFTPPassword = "splio", .SplioFTPKnownHostsFile = sshd.KnownHosts,
            .SplioFTPUploadDirectory = "upload", .SplioFTPOptOutDir = "optout", .SplioFTPDownloadDirectory = "download", .DaysToGenerate = 7, .FTPDoTransfer = True}
    End Sub

    ''' <summary>Puts a file on the server, under the user's home.</summary>
    Public Sub PutFile(remote As String, content As String)
        File.WriteAllText(Path.Combine(Home, remote), content)
        Run("chown", "-R splio: " & Home)
    End Sub

    ''' <summary>A local file with this content, in a new temporary folder.</summary>
    Public Function LocalFile(name As String, content As String) As String
        Dim f = Path.Combine(Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N"))).FullName, name)
        File.WriteAllText(f, content)
        Return f
    End Function

    Friend Sub Run(program As String, args As String)
        Using p = Process.Start(New ProcessStartInfo(program, args) With {.UseShellExecute = False})
            p.WaitForExit()
        End Using
    End Sub
End Module

''' <summary>One sshd on a free port of 127.0.0.1 for the tests that reach the SFTP server, stopped
''' when they are done.</summary>
Public Class Sshd
    Implements IDisposable
    Public ReadOnly Port As Integer
    ''' <summary>A known_hosts file that gives this sshd's host key.</summary>
    Public ReadOnly KnownHosts As String
    Private ReadOnly process As Process
    Private ReadOnly dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "sshd-" & Guid.NewGuid.ToString("N"))).FullName

    Public Sub New()
        Run("ssh-keygen", $"-q -t ed25519 -N """" -f {dir}/key")
        Dim free As New TcpListener(IPAddress.Loopback, 0)
        free.Start()
        Port = CType(free.LocalEndpoint, IPEndPoint).Port
        free.Stop()
        KnownHosts = Path.Combine(dir, "known_hosts")
        File.WriteAllText(KnownHosts, $"[localhost]:{Port} " & File.ReadAllText(Path.Combine(dir, "key.pub")))
        process = Process.Start("/usr/sbin/sshd", $"-D -f /dev/null -h {dir}/key -p {Port} -o ListenAddress=127.0.0.1 -o ""Subsystem=sftp internal-sftp"" -o PidFile=none -o UsePAM=no")
        For i = 1 To 100
            Try
                Using c As New TcpClient("127.0.0.1", Port)
                End Using
                Exit For
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        process.Kill()
        process.WaitForExit()
        Directory.Delete(dir, True)
    End Sub
End Class

<CollectionDefinition("sftp")>
Public Class SftpCollection
    Implements ICollectionFixture(Of Sshd)
End Class
