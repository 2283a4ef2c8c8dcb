' Stand-in for SQL Server's network side: a TDS 7.4 listener on 127.0.0.1 that answers what Mono's
' SqlClient sends for this project (login without TLS, SQL batches, RPC sp_executesql and stored
' procedures with OUTPUT parameters, transactions) and runs the statements through SqlDatabase.
' A failing statement goes back as an ERROR token, which the client raises as SqlException.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' Serves TDS only on the loopback address and accepts any login without checking credentials or
''' offering TLS, unlike SQL Server. Each accepted connection gets its own background thread, and
''' all connections run their requests against the one SqlDatabase loaded in the constructor.
''' </summary>
Public Class TdsServer
    Implements IDisposable

    ''' <summary>
    ''' The packet size is fixed. The size the client asks for at login is ignored and 4096 is
    ''' announced, whereas SQL Server adopts the size the login requests.
    ''' </summary>
    Private Const PacketSize = 4096
    Private ReadOnly listener As TcpListener
    Public ReadOnly Database As SqlDatabase

    ''' <summary>Loads the .sql files (schema, then seed data) and listens on the port (0: a free one).</summary>
    Public Sub New(port As Integer, dbFile As String, ParamArray sqlFiles As String())
        Database = New SqlDatabase(dbFile)
        For Each f In sqlFiles
            Database.RunScript(File.ReadAllText(f))
        Next
        listener = New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Dim t As New Thread(AddressOf Accept) With {.IsBackground = True}
        t.Start()
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Stop()
    End Sub

    Private Sub Accept()
        Try
            While True
                Dim client = listener.AcceptTcpClient()
                Dim t As New Thread(Sub() Serve(client)) With {.IsBackground = True}
                t.Start()
            End While
        Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
            ' Dispose stopped the listener.
        End Try
    End Sub

    Private Sub Serve(client As TcpClient)
        Using client
            Try
                Dim stream = client.GetStream()
                Do
                    Dim type As Byte
                    Dim msg = ReadMessage(stream, type)
                    If msg Is Nothing Then Exit Do
                    Dim w As New BinaryWriter(New MemoryStream)
                    Select Case type
                        Case 18 ' PRELOGIN: version 10.50; ENCRYPTION 2, not supported, so the login comes without TLS
                            w.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF, 10, 50, 6, &H40, 0, 0, 2, 0, 0})
                        Case 16 ' LOGIN7: any user; database Detail, collation Latin1 (code page 1252), TDS 7.4
                            ' The database is always reported as Detail, whatever database the
                            ' login names; SQL Server would switch to the requested one or refuse
                            ' the login.
                            EnvChange(w, 1, BVarChar("Detail"), BVarChar("master"))
                            EnvChange(w, 7, BVarByte(TdsType.Collation), BVarByte({}))
                            EnvChange(w, 4, BVarChar(PacketSize.ToString), BVarChar(PacketSize.ToString))
                            Dim prog = BVarChar("Microsoft SQL Server")
                            w.Write(CByte(&HAD))
                            w.Write(CShort(prog.Length + 9))
                            w.Write(New Byte() {1, &H74, 0, 0, 4})
                            w.Write(prog)
                            w.Write(New Byte() {10, 50, 6, &H40})
                            Done(w, &HFD, 0, 0)
                        Case 1 : Batch(w, msg)
                        Case 3 : Rpc(w, msg)
                        Case 14 : TransactionRequest(w, msg)
                        Case 6 : Done(w, &HFD, &H20, 0)
                    End Select
                    Send(stream, CType(w.BaseStream, MemoryStream).ToArray())
                Loop
            Catch ex As IOException
            Catch ex As Exception
                Console.Error.WriteLine(ex) ' the connection is dropped
            End Try
        End Using
    End Sub

    Private Shared Function ReadMessage(s As Stream, ByRef type As Byte) As Byte()
        Dim msg As New MemoryStream
        Dim header(7) As Byte
        Do
            If Not ReadFully(s, header) Then Return Nothing
            type = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            If Not ReadFully(s, body) Then Return Nothing
            msg.Write(body, 0, body.Length)
        Loop Until (header(1) And 1) = 1
        Return msg.ToArray
    End Function

    Private Shared Function ReadFully(s As Stream, buffer As Byte()) As Boolean
        Dim n = 0
        While n < buffer.Length
            Dim r = s.Read(buffer, n, buffer.Length - n)
            If r = 0 Then Return False
            n += r
        End While
        Return True
    End Function

    Private Shared Sub Send(s As Stream, data As Byte())
        Dim offset = 0, id = 1
        Do
            Dim n = Math.Min(PacketSize - 8, data.Length - offset)
            Dim last = offset + n = data.Length
            s.Write(New Byte() {4, If(last, 1, 0), CByte((n + 8) >> 8), CByte((n + 8) And 255), 0, 0, CByte(id Mod 256), 0}, 0, 8)
            s.Write(data, offset, n)
            offset += n
            id += 1
        Loop Until offset = data.Length
    End Sub

    ''' <summary>Runs a request; an error goes back as an ERROR token. A closing DONE (DONEPROC) follows.</summary>
    Private Shared Sub Answer(w As BinaryWriter, doneToken As Byte, request As Action)
        Dim status = 0
        Try
            request()
        Catch ex As Exception
            ' Every failure goes out as error 50000, state 1, severity 16, whatever went wrong,
            ' where SQL Server sends the real error number and severity.
            WriteError(w, ex.Message)
            status = 2
        End Try
        Done(w, doneToken, status, 0)
    End Sub

    Private Sub Batch(w As BinaryWriter, msg As Byte())
        Dim skip = BitConverter.ToInt32(msg, 0)
        Answer(w, &HFD, Sub() WriteResults(w, Database.ExecuteBatch(Encoding.Unicode.GetString(msg, skip, msg.Length - skip), Nothing), &HFD))
    End Sub

    ''' <summary>sp_executesql (proc id 10: @stmt, @params, then the statement's parameters) or a stored
    ''' procedure by name; OUTPUT parameters go back as RETURNVALUE tokens.</summary>
    Private Sub Rpc(w As BinaryWriter, msg As Byte())
        Dim r As New TdsReader(msg) With {.Pos = BitConverter.ToInt32(msg, 0)}
        Dim nameLength = r.U16()
        Dim name = If(nameLength = &HFFFF, "#" & r.U16(), r.Text(nameLength * 2, Encoding.Unicode))
        r.U16()
        Dim params As New List(Of RpcParam)
        While r.Pos < msg.Length
            params.Add(r.Param())
        End While
        Dim isSql = name = "#10" OrElse name.EndsWith("sp_executesql", StringComparison.OrdinalIgnoreCase)
        Dim args = If(isSql, params.Skip(2).ToList, params)
        Dim vars = args.ToDictionary(Function(p) p.Name, Function(p) p.Value, StringComparer.OrdinalIgnoreCase)
        Answer(w, &HFE, Sub()
                            If isSql Then WriteResults(w, Database.ExecuteBatch(params(0).Value, vars), &HFF) Else Database.CallProcedure(name, vars)
                            w.Write(CByte(&H79))
                            w.Write(0)
                            For i = 0 To args.Count - 1
                                If args(i).Output Then
                                    w.Write(CByte(&HAC))
                                    w.Write(CShort(i + params.Count - args.Count))
                                    w.Write(BVarChar(args(i).Name))
                                    w.Write(CByte(1))
                                    w.Write(0)
                                    w.Write(CShort(1))
                                    args(i).Type.WriteInfo(w)
                                    args(i).Type.WriteValue(w, vars(args(i).Name))
                                End If
                            Next
                        End Sub)
    End Sub

    ''' <summary>Begin (5), commit (7) and rollback (8) requests, answered with their ENVCHANGE.</summary>
    Private Sub TransactionRequest(w As BinaryWriter, msg As Byte())
        Dim request = BitConverter.ToUInt16(msg, BitConverter.ToInt32(msg, 0))
        ' The descriptor is always 1, and request codes other than 5, 7 and 8 get only a DONE. SQL
        ' Server issues a distinct descriptor per transaction and also serves requests such as
        ' savepoints.
        Dim descriptor = BVarByte(BitConverter.GetBytes(1L))
        Answer(w, &HFD, Sub()
                            Select Case request
                                Case 5
                                    Database.Transaction("BEGIN")
                                    EnvChange(w, 8, descriptor, BVarByte({}))
                                Case 7
                                    Database.Transaction("COMMIT")
                                    EnvChange(w, 9, BVarByte({}), descriptor)
                                Case 8
                                    Database.Transaction("ROLLBACK")
                                    EnvChange(w, 10, BVarByte({}), descriptor)
                            End Select
                        End Sub)
    End Sub

    ''' <summary>Each statement's columns and rows, or the number of rows it changed.</summary>
    Private Shared Sub WriteResults(w As BinaryWriter, results As List(Of StatementResult), doneToken As Byte)
        For Each r In results
            If r.Names.Count = 0 Then
                Done(w, doneToken, If(r.RecordsAffected >= 0, &H11, 1), Math.Max(r.RecordsAffected, 0))
                Continue For
            End If
            Dim types = Enumerable.Range(0, r.Names.Count).Select(Function(i) TdsType.ForColumn(r.Types(i), r.Rows.Select(Function(row) row(i)))).ToList
            w.Write(CByte(&H81))
            w.Write(CShort(r.Names.Count))
            For i = 0 To r.Names.Count - 1
                w.Write(0)
                w.Write(CShort(1)) ' nullable: without it the client reads INTN columns as fixed-length
                types(i).WriteInfo(w)
                w.Write(BVarChar(r.Names(i)))
            Next
            For Each row In r.Rows
                w.Write(CByte(&HD1))
                For i = 0 To row.Length - 1
                    types(i).WriteValue(w, row(i))
                Next
            Next
            Done(w, doneToken, &H11, r.Rows.Count, &HC1)
        Next
    End Sub

    Private Shared Sub Done(w As BinaryWriter, token As Byte, status As Integer, count As Long, Optional command As Short = 0)
        w.Write(token)
        w.Write(CShort(status))
        w.Write(command)
        w.Write(count)
    End Sub

    Private Shared Sub WriteError(w As BinaryWriter, message As String)
        message = Left(message, 4000)
        Dim server = BVarChar("localhost")
        w.Write(CByte(&HAA))
        w.Write(CShort(message.Length * 2 + server.Length + 13))
        w.Write(50000)
        w.Write(New Byte() {1, 16})
        w.Write(CShort(message.Length))
        w.Write(Encoding.Unicode.GetBytes(message))
        w.Write(server)
        w.Write(CByte(0))
        w.Write(1)
    End Sub

    Private Shared Sub EnvChange(w As BinaryWriter, type As Byte, newValue As Byte(), oldValue As Byte())
        w.Write(CByte(&HE3))
        w.Write(CShort(1 + newValue.Length + oldValue.Length))
        w.Write(type)
        w.Write(newValue)
        w.Write(oldValue)
    End Sub

    Private Shared Function BVarChar(s As String) As Byte()
        Return New Byte() {CByte(s.Length)}.Concat(Encoding.Unicode.GetBytes(s)).ToArray
    End Function

    Private Shared Function BVarByte(b As Byte()) As Byte()
        Return New Byte() {CByte(b.Length)}.Concat(b).ToArray
    End Function
End Class

Friend Class RpcParam
    Public Name As String
    Public Output As Boolean
    Public Type As TdsType
    Public Value As Object
End Class

''' <summary>Reads the parts of a client message: RPC parameters with their TYPE_INFO and value.</summary>
Friend Class TdsReader
    Private ReadOnly b As Byte()
    Public Pos As Integer

    Public Sub New(b As Byte())
        Me.b = b
    End Sub

    Public Function Bytes(n As Integer) As Byte()
        Dim r = b.Skip(Pos).Take(n).ToArray
        Pos += n
        Return r
    End Function

    Public Function U8() As Integer
        Pos += 1
        Return b(Pos - 1)
    End Function

    Public Function U16() As Integer
        Pos += 2
        Return BitConverter.ToUInt16(b, Pos - 2)
    End Function

    Public Function Text(n As Integer, enc As Encoding) As String
        Pos += n
        Return enc.GetString(b, Pos - n, n)
    End Function

    Public Function Param() As RpcParam
        Dim p As New RpcParam With {.Name = Text(U8() * 2, Encoding.Unicode), .Output = (U8() And 1) = 1}
        Dim t As New TdsType With {.Code = U8()}
        Select Case t.Code
            Case &H26, &H68, &H6D, &H6F : t.Size = U8()
            Case &H6A, &H6C
                t.Size = U8()
                t.Precision = U8()
                t.Scale = U8()
            Case &HA7, &HAF, &HE7, &HEF
                t.Size = U16()
                Pos += 5
            ' Another parameter type drops the whole connection rather than failing only the
            ' request, because Param runs before Answer and the exception reaches the handler in
            ' Serve. SQL Server accepts these types.
            Case Else : Throw New NotSupportedException($"Parameter type 0x{t.Code:X2} is not served by this stand-in.")
        End Select
        p.Type = t
        If t.IsText Then
            Dim enc = If(t.Code >= &HE7, Encoding.Unicode, TdsType.Ansi)
            If t.Size <> &HFFFF Then
                Dim n = U16()
                If n <> &HFFFF Then p.Value = Text(n, enc)
            ElseIf BitConverter.ToInt64(Bytes(8), 0) <> -1 Then ' PLP: chunks until one of length 0
                Dim data As New List(Of Byte)
                Dim chunk = BitConverter.ToInt32(Bytes(4), 0)
                While chunk > 0
                    data.AddRange(Bytes(chunk))
                    chunk = BitConverter.ToInt32(Bytes(4), 0)
                End While
                p.Value = enc.GetString(data.ToArray)
            End If
            Return p
        End If
        Dim len = U8()
        If len = 0 Then Return p
        Dim v = Bytes(len)
        Select Case t.Code
            Case &H26 : p.Value = If(len = 1, v(0), If(len = 2, BitConverter.ToInt16(v, 0), If(len = 4, BitConverter.ToInt32(v, 0), BitConverter.ToInt64(v, 0))))
            Case &H68 : p.Value = v(0) <> 0
            Case &H6D : p.Value = If(len = 4, CDbl(BitConverter.ToSingle(v, 0)), BitConverter.ToDouble(v, 0))
            Case &H6F : p.Value = New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(v, 0)).AddTicks(CLng(BitConverter.ToUInt32(v, 4)) * 100000 \ 3)
            Case Else : p.Value = New Decimal(BitConverter.ToInt32(v, 1), BitConverter.ToInt32(v, 5), BitConverter.ToInt32(v, 9), v(0) = 0, t.Scale)
        End Select
        Return p
    End Function
End Class

''' <summary>The TDS types this stand-in sends: INTN, BITN, FLTN, DECIMALN, DATETIMN and NVARCHAR.</summary>
Friend Class TdsType
    ''' <summary>Latin1_General, case-insensitive: code page 1252 for VARCHAR values.</summary>
    Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Public Shared ReadOnly Ansi As Encoding = Encoding.GetEncoding(1252)
    Public Code As Integer, Size As Integer, Precision As Integer, Scale As Integer

    Public ReadOnly Property IsText As Boolean
        Get
            Return Code = &HA7 OrElse Code = &HAF OrElse Code = &HE7 OrElse Code = &HEF
        End Get
    End Property

    ''' <summary>From a declared type (or CONVERT target); without one, from the values themselves.</summary>
    Public Shared Function ForColumn(declared As String, values As IEnumerable(Of Object)) As TdsType
        Dim t = declared.ToUpperInvariant
        If t = "" Then
            Dim v = values.FirstOrDefault(Function(x) x IsNot DBNull.Value)
            If TypeOf v Is String Then t = "NVARCHAR"
            If TypeOf v Is Double Then t = "FLOAT"
            If values.Any(Function(x) TypeOf x Is Long AndAlso (x > Integer.MaxValue OrElse x < Integer.MinValue)) Then t = "BIGINT"
        End If
        Dim scale = Text.RegularExpressions.Regex.Match(t, ",\s*(\d+)")
        If t.Contains("BIGINT") Then Return New TdsType With {.Code = &H26, .Size = 8}
        If t.Contains("SMALLINT") Then Return New TdsType With {.Code = &H26, .Size = 2}
        If t.Contains("TINYINT") Then Return New TdsType With {.Code = &H26, .Size = 1}
        If t.Contains("INT") OrElse t = "" Then Return New TdsType With {.Code = &H26, .Size = 4}
        If t = "BIT" Then Return New TdsType With {.Code = &H68, .Size = 1}
        If t.Contains("DEC") OrElse t.Contains("NUMERIC") OrElse t.Contains("MONEY") Then Return New TdsType With {.Code = &H6A, .Size = 17, .Precision = 38, .Scale = If(scale.Success, CInt(scale.Groups(1).Value), If(t.Contains("MONEY"), 4, 0))}
        If t.Contains("FLOAT") OrElse t.Contains("REAL") OrElse t.Contains("DOUBLE") Then Return New TdsType With {.Code = &H6D, .Size = 8}
        If t.Contains("DATE") OrElse t.Contains("TIME") Then Return New TdsType With {.Code = &H6F, .Size = 8}
        Return New TdsType With {.Code = &HE7, .Size = 8000}
    End Function

    Public Sub WriteInfo(w As BinaryWriter)
        If IsText Then
            w.Write(CByte(&HE7))
            w.Write(CShort(8000))
            w.Write(Collation)
            Return
        End If
        w.Write(CByte(Code))
        w.Write(CByte(Size))
        If Code = &H6A OrElse Code = &H6C Then w.Write(New Byte() {CByte(Precision), CByte(Scale)})
    End Sub

    Public Sub WriteValue(w As BinaryWriter, v As Object)
        If IsText Then
            If v Is Nothing OrElse v Is DBNull.Value Then
                w.Write(CUShort(&HFFFF))
            Else
                ' Text values are cut to 4000 characters, and WriteInfo declares every text column
                ' with an 8000-byte maximum whatever its real type. SQL Server sends longer values
                ' in full.
                Dim s = Encoding.Unicode.GetBytes(Left(Convert.ToString(v, CultureInfo.InvariantCulture), 4000))
                w.Write(CShort(s.Length))
                w.Write(s)
            End If
            Return
        End If
        If v Is Nothing OrElse v Is DBNull.Value Then
            w.Write(CByte(0))
            Return
        End If
        Select Case Code
            Case &H26
                w.Write(CByte(Size))
                Dim n = Convert.ToInt64(v, CultureInfo.InvariantCulture)
                w.Write(BitConverter.GetBytes(n), 0, Size)
            Case &H68
                w.Write(New Byte() {1, If(Convert.ToBoolean(v), 1, 0)})
            Case &H6D
                w.Write(CByte(8))
                w.Write(Convert.ToDouble(v, CultureInfo.InvariantCulture))
            Case &H6F
                Dim d = ToDate(v)
                w.Write(CByte(8))
                w.Write((d.Date - New Date(1900, 1, 1)).Days)
                w.Write(CInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)))
            Case Else
                Dim d = Decimal.Round(Convert.ToDecimal(v, CultureInfo.InvariantCulture), Scale)
                w.Write(New Byte() {17, If(d < 0, 0, 1)})
                w.Write(Decimal.ToUInt64(Math.Abs(d) * CDec(10 ^ Scale)))
                w.Write(0L)
        End Select
    End Sub
End Class
