' Example host: sets gCxString and gConfig from the environment (by default the SQL Server stand-in
' and the sshd on this machine), runs the job named by the first argument and prints its result.
Module Program
    ''' <summary>
    ''' Returns the variable's value, or fallback only when the variable is not set at all; a
    ''' variable set to an empty string comes back as "" and is used as is.
    ''' </summary>
    Private Function Env(name As String, fallback As String) As String
        Return If(Environment.GetEnvironmentVariable(name), fallback)
    End Function

    Function Main(args As String()) As Integer
        gCxString = Env("RENVAVIK_DB", "Data Source=localhost,1433;Initial Catalog=Detail;User ID=renvavik;Password=renvavik;Encrypt=False")
        ' The numeric settings go through CInt, so a non-numeric value throws before any job runs.
        ' The two flags are on only when the variable is exactly "1": "true" or "yes" leave
        ' GenerateAllFidel off and turn FTPDoTransfer off.
        gConfig = New cConfig With {
            .SplioFTPServer = Env("SPLIO_FTP_SERVER", "localhost"),
            .SplioFTPPort = CInt(Env("SPLIO_FTP_PORT", "2222")),
            .SplioFTPUser = Env("SPLIO_FTP_USER", "splio"),
            .SplioFTPPassword = Env("SPLIO_FTP_PASSWORD", "splio"),
            .SplioFTPKnownHostsFile = Env("SPLIO_FTP_KNOWN_HOSTS", gConfig.SplioFTPKnownHostsFile),
            .SplioFTPUploadDirectory = Env("SPLIO_UPLOAD_DIR", "upload"),
            .SplioFTPOptOutDir = Env("SPLIO_OPTOUT_DIR", "optout"),
            .SplioFTPDownloadDirectory = Env("SPLIO_DOWNLOAD_DIR", "download"),
            .idMagWeb = CInt(Env("SPLIO_IDMAGWEB", "259")),
            .DaysToGenerate = CInt(Env("SPLIO_DAYS", "7")),
            .GenerateAllFidel = Env("SPLIO_ALL_FIDEL", "0") = "1",
            .FTPDoTransfer = Env("SPLIO_TRANSFER", "1") = "1"}

        ' ok stays False unless a job reports success, so an unknown job exits with code 1. errors
        ' is filled only by the Process jobs.
        Dim ok As Boolean, result As String = "", errors As String = ""
        ' With no argument the job name is "", which falls to Case Else and prints the usage line.
        ' The jobs that take arguments index args directly, so too few arguments throw
        ' IndexOutOfRangeException.
        Select Case If(args.Length = 0, "", args(0))
            Case "blacklist" : ok = Blacklist.Process(errors, result)
            Case "aid" : ok = ImportAID.Process(errors, result)
            Case "aid2" : ok = ImportAID2.Process(errors, result)
            Case "aid3" : ok = ImportAID3.Process(errors, result)
            Case "normalize"
                Dim nbrItems As Integer
                ' Date.Parse reads the date in the current culture. Start signals success by
                ' returning Nothing, which is why ok tests for Nothing and a successful run prints
                ' an empty result line.
                result = NormalizeMobile10.Start(Date.Parse(args(1)), nbrItems)
                ok = result Is Nothing
                Console.WriteLine("nbrItems: {0}", nbrItems)
            Case "oneshot" : ok = SplioGenerate.StartOneShotGeneration(result)
            Case "generate" : ok = SplioGenerate.StartGeneration(result)
            Case "import"
                ' The import reports through the two delegates, so result stays "" and prints as a
                ' blank line.
                Dim import As New SplioImport(AddressOf Console.WriteLine) With {.statusDisplay = Sub(s) Console.WriteLine("[status] " & s)}
                ok = import.StartImport()
            Case "upload" : ok = SplioFTP.Upload(args(1), args(2), result)
            Case "download" : ok = SplioFTP.DownloadFiles(args(1), args(2), args(3), result)
            Case "delete" : ok = SplioFTP.Delete(args(1), args(2), result)
            Case "move" : ok = SplioFTP.Move(args(1), args(2), result)
            Case Else
                result = "Jobs: blacklist | aid | aid2 | aid3 | normalize DATE | oneshot | generate | import | upload FILE DIR | download LOCALDIR DIR WILDCARD | delete FILE DIR | move FROM TO"
        End Select
        Console.WriteLine(result)
        If Not String.IsNullOrEmpty(errors) Then Console.WriteLine(errors)
        ' The process exit code is 0 when the job succeeded and 1 otherwise, including the usage
        ' case.
        Return If(ok, 0, 1)
    End Function
End Module
