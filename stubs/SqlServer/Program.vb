' Stand-in for SQL Server: serves the database Detail over TDS, from SQLite, on 127.0.0.1.
' Usage: SqlServer PORT SCHEMA.sql [SEED.sql ...] [--db FILE]   (in memory without --db)
Imports System.Threading

Module Program
    Sub Main(args As String())
        Dim files = args.Skip(1).ToList
        Dim dbFile As String = Nothing
        Dim i = files.IndexOf("--db")
        If i >= 0 Then
            dbFile = files(i + 1)
            files.RemoveRange(i, 2)
        End If
        Using server As New TdsServer(CInt(args(0)), dbFile, files.ToArray)
            Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:{0}", server.Port)
            Thread.Sleep(Timeout.Infinite)
        End Using
    End Sub
End Module
