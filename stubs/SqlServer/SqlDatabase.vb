' Stand-in for SQL Server's engine: runs the project's T-SQL (schema, routines and what LINQ to SQL
' sends) on SQLite. Only what the project's statements and schema need is rewritten.
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

''' <summary>What one statement gave: its columns and rows, or the number of rows it changed.</summary>
Public Class StatementResult
    Public Names As New List(Of String)
    ''' <summary>The declared type of each column, or the CONVERT target of a computed one, or "".</summary>
    Public Types As New List(Of String)
    Public Rows As New List(Of Object())
    Public RecordsAffected As Integer
End Class

Public Class SqlDatabase
    Private Const Opts As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
    Private Shared ReadOnly LogStatements As Boolean = Environment.GetEnvironmentVariable("SQLSERVER_LOG") = "1"
    Private ReadOnly cx As SqliteConnection
    Private ReadOnly procedures As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly functions As New Dictionary(Of String, Tuple(Of String(), String))(StringComparer.OrdinalIgnoreCase)
    ''' <summary>Table name to its IDENTITY column.</summary>
    Private ReadOnly identities As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>SCOPE_IDENTITY(): the identity of the last row inserted by this batch or routine.</summary>
    Private lastIdentity As Object = DBNull.Value

    Shared Sub New()
        For Each t In {GetType(GetDateFunction), GetType(LenFunction), GetType(ConvertFunction), GetType(DateAddFunction)}
            SqliteFunction.RegisterFunction(t)
        Next
    End Sub

    ''' <summary>The tables live in a database attached as dbo, so [dbo].[T] and a bare T both resolve.</summary>
    Public Sub New(Optional dbFile As String = Nothing)
        cx = New SqliteConnection("Data Source=:memory:")
        cx.Open()
        Raw("ATTACH DATABASE @file AS dbo", If(dbFile, ":memory:"))
    End Sub

    Private Function Raw(sql As String, Optional file As String = Nothing) As Object
        Using cmd = cx.CreateCommand()
            cmd.CommandText = sql
            If file IsNot Nothing Then cmd.Parameters.Add(New SqliteParameter("@file", file))
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>Runs a .sql file: batches split by GO; CREATE PROCEDURE and CREATE FUNCTION are kept
    ''' to be run by the stand-in; CREATE TABLE gets its IDENTITY column filled by a trigger.</summary>
    Public Sub RunScript(script As String)
        SyncLock Me
            For Each batch In Regex.Split(script, "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                Dim r = Regex.Match(batch, "^(?:\s|--[^\n]*\n)*CREATE\s+(PROCEDURE|PROC|FUNCTION)\s+([\w\.\[\]]+)\s*\(?(.*?)\)?\s+(?:RETURNS\s+\S+\s+)?AS\s+BEGIN\s+(.*)\bEND\s*;?\s*$", Opts)
                If Not r.Success Then
                    For Each stmt In SplitTop(batch, ";"c)
                        If Regex.IsMatch(stmt, "^CREATE\s+TABLE", Opts) Then CreateTable(stmt) Else ExecuteStatement(stmt, Nothing)
                    Next
                ElseIf r.Groups(1).Value.ToUpper = "FUNCTION" Then
                    Dim params = Regex.Matches(r.Groups(3).Value, "@\w+").Cast(Of Match).Select(Function(p) p.Value).ToArray
                    functions(RoutineName(r.Groups(2).Value)) = Tuple.Create(params, Regex.Replace(r.Groups(4).Value.Trim, "^RETURN\s+", "", Opts))
                Else
                    procedures(RoutineName(r.Groups(2).Value)) = r.Groups(4).Value
                End If
            Next
        End SyncLock
    End Sub

    Private Shared Function RoutineName(name As String) As String
        Return Regex.Replace(name.Replace("[", "").Replace("]", ""), "^dbo\.", "", RegexOptions.IgnoreCase)
    End Function

    Private Sub CreateTable(stmt As String)
        Dim table = Regex.Match(stmt, "TABLE\s+(?:\[?\w+\]?\.)?\[?(\w+)\]?", Opts).Groups(1).Value
        Dim id = Regex.Match(stmt, "\[?(\w+)\]?\s+\w+\s+IDENTITY", Opts)
        stmt = Regex.Replace(stmt, "^CREATE\s+TABLE", "CREATE TABLE IF NOT EXISTS", Opts)
        If id.Success Then
            Dim col = id.Groups(1).Value
            identities(table) = col
            ' SQLite fills no INT column by itself, and a NULL key is allowed until the trigger sets it.
            Raw(Regex.Replace(stmt, "\s+IDENTITY(\s*\([\d\s,]+\))?(\s+NOT\s+NULL)?", "", Opts))
            Raw($"CREATE TRIGGER IF NOT EXISTS dbo.[{table}_identity] AFTER INSERT ON [{table}] WHEN NEW.[{col}] IS NULL BEGIN " &
                $"UPDATE [{table}] SET [{col}] = (SELECT IFNULL(MAX([{col}]), 0) + 1 FROM [{table}]) WHERE rowid = NEW.rowid; END")
        Else
            Raw(stmt)
        End If
    End Sub

    ''' <summary>Runs a batch of statements; parameters are named as in the text (@p0, @id ...).</summary>
    Public Function ExecuteBatch(sql As String, params As Dictionary(Of String, Object)) As List(Of StatementResult)
        SyncLock Me
            lastIdentity = DBNull.Value
            Return SplitTop(sql, ";"c, True).Select(Function(s) If(Regex.IsMatch(s, "^EXEC", Opts), Exec(s, params), ExecuteStatement(s, params))).ToList
        End SyncLock
    End Function

    ''' <summary>EXEC [@ret =] proc @param = @pN [OUTPUT], ...: as LINQ to SQL calls a stored procedure.</summary>
    Private Function Exec(stmt As String, vars As Dictionary(Of String, Object)) As StatementResult
        Dim m = Regex.Match(stmt, "^EXEC(?:UTE)?\s+(?:(@\w+)\s*=\s*)?([\w\.\[\]]+)\s*(.*)$", Opts)
        Dim procVars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Dim outputs As New Dictionary(Of String, String)
        For Each arg In SplitTop(m.Groups(3).Value, ","c)
            Dim a = Regex.Match(arg, "^(@\w+)\s*=\s*(@\w+)(\s+OUT(PUT)?)?$", Opts)
            procVars(a.Groups(1).Value) = vars(a.Groups(2).Value)
            If a.Groups(3).Success Then outputs(a.Groups(1).Value) = a.Groups(2).Value
        Next
        CallProcedure(m.Groups(2).Value, procVars)
        For Each o In outputs
            vars(o.Value) = procVars(o.Key)
        Next
        If m.Groups(1).Success Then vars(m.Groups(1).Value) = 0
        Return New StatementResult With {.RecordsAffected = -1}
    End Function

    ''' <summary>Runs a stored procedure; vars holds its parameters and gets back their final values.</summary>
    Public Sub CallProcedure(name As String, vars As Dictionary(Of String, Object))
        SyncLock Me
            Dim body As String = Nothing
            If Not procedures.TryGetValue(RoutineName(name), body) Then Throw New InvalidOperationException($"Could not find stored procedure '{name}'.")
            lastIdentity = DBNull.Value
            For Each stmt In SplitTop(body, ";"c)
                Dim setVar = Regex.Match(stmt, "^SET\s+(@\w+)\s*=\s*(.*)$", Opts)
                If setVar.Success Then
                    vars(setVar.Groups(1).Value) = ExecuteStatement("SELECT " & setVar.Groups(2).Value, vars).Rows(0)(0)
                ElseIf Regex.IsMatch(stmt, "^SELECT\s+@\w+\s*=", Opts) Then
                    ' SELECT @a = x, @b = y FROM ...: the last row's values go to the variables.
                    Dim targets As New List(Of String)
                    Dim items = SplitTop(stmt.Substring(6), ","c).Select(Function(item)
                                                                              Dim t = Regex.Match(item, "^(@\w+)\s*=\s*")
                                                                              If t.Success Then targets.Add(t.Groups(1).Value)
                                                                              Return item.Substring(t.Length)
                                                                          End Function).ToList
                    Dim rows = ExecuteStatement("SELECT " & String.Join(", ", items), vars).Rows
                    If rows.Count > 0 Then
                        For i = 0 To targets.Count - 1
                            vars(targets(i)) = rows.Last()(i)
                        Next
                    End If
                Else
                    ExecuteStatement(stmt, vars)
                End If
            Next
        End SyncLock
    End Sub

    Public Sub Transaction(command As String)
        SyncLock Me
            Raw(command)
        End SyncLock
    End Sub

    Private Function ExecuteStatement(sql As String, vars As Dictionary(Of String, Object)) As StatementResult
        Dim hints As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim text = Translate(sql, hints)
        Dim result As New StatementResult
        If LogStatements Then Console.WriteLine(text)
        Using cmd = cx.CreateCommand()
            cmd.CommandText = text
            For Each m As Match In Regex.Matches(Regex.Replace(text, "'[^']*'", ""), "@\w+")
                If Not cmd.Parameters.Contains(m.Value) Then
                    Dim v As Object = Nothing
                    If vars IsNot Nothing Then vars.TryGetValue(m.Value, v)
                    cmd.Parameters.Add(New SqliteParameter(m.Value, ToSqlite(v)))
                End If
            Next
            Using rd = cmd.ExecuteReader()
                For i = 0 To rd.FieldCount - 1
                    Dim t = rd.GetDataTypeName(i)
                    If t = "" Then hints.TryGetValue(rd.GetName(i), t)
                    result.Names.Add(rd.GetName(i))
                    result.Types.Add(If(t, ""))
                Next
                While rd.Read()
                    Dim row(rd.FieldCount - 1) As Object
                    For i = 0 To rd.FieldCount - 1
                        row(i) = rd.GetValue(i)
                    Next
                    result.Rows.Add(row)
                End While
                result.RecordsAffected = rd.RecordsAffected
            End Using
        End Using
        Dim insert = Regex.Match(text, "^INSERT\s+INTO\s+(?:\[?\w+\]?\.)?\[?(\w+)\]?", Opts)
        If insert.Success AndAlso result.RecordsAffected > 0 AndAlso identities.ContainsKey(insert.Groups(1).Value) Then
            Dim table = insert.Groups(1).Value
            lastIdentity = Raw($"SELECT [{identities(table)}] FROM [{table}] WHERE rowid = last_insert_rowid()")
        End If
        Return result
    End Function

    ''' <summary>T-SQL to SQLite: inlined scalar functions, SCOPE_IDENTITY, STRING_AGG, the date part of
    ''' DATEADD and the type of CONVERT quoted, TOP turned into LIMIT.</summary>
    Private Function Translate(sql As String, hints As Dictionary(Of String, String)) As String
        Dim s = sql
        For Each f In functions
            Dim m = Regex.Match(s, "(?:\[?dbo\]?\.)?\[?" & f.Key & "\]?\s*\(", Opts)
            While m.Success
                Dim close = FindClose(s, m.Index + m.Length)
                Dim args = SplitTop(s.Substring(m.Index + m.Length, close - m.Index - m.Length), ","c)
                Dim body = f.Value.Item2
                For i = 0 To f.Value.Item1.Length - 1
                    body = Regex.Replace(body, f.Value.Item1(i) & "\b", "(" & args(i).Replace("$", "$$") & ")", Opts)
                Next
                s = s.Substring(0, m.Index) & "(" & body & ")" & s.Substring(close + 1)
                m = Regex.Match(s, "(?:\[?dbo\]?\.)?\[?" & f.Key & "\]?\s*\(", Opts)
            End While
        Next
        s = Regex.Replace(s, "\bSCOPE_IDENTITY\s*\(\s*\)", If(lastIdentity Is DBNull.Value, "NULL", CStr(lastIdentity)), Opts)
        s = Regex.Replace(s, "\bSTRING_AGG\s*\(", "group_concat(", Opts)
        s = Regex.Replace(s, "\bDATEADD\s*\(\s*(\w+)\s*,", "DATEADD('$1',", Opts)
        Const convert = "\bCONVERT\s*\(\s*(\w+(?:\s*\([\d\s,]+\))?)\s*,"
        Dim c = Regex.Match(s, convert, Opts)
        While c.Success
            Dim named = Regex.Match(s.Substring(FindClose(s, c.Index + c.Length) + 1), "^\s+AS\s+\[?(\w+)\]?", Opts)
            If named.Success Then hints(named.Groups(1).Value) = c.Groups(1).Value
            s = s.Substring(0, c.Index) & "CONVERT('" & c.Groups(1).Value & "'," & s.Substring(c.Index + c.Length)
            c = Regex.Match(s, convert, Opts)
        End While
        Const top = "\bTOP\s*(?:\(\s*([\w@]+)\s*\)|(\d+))"
        Dim t = Regex.Match(s, top, Opts)
        While t.Success
            Dim endAt = FindClose(s, t.Index)
            s = s.Substring(0, t.Index) & s.Substring(t.Index + t.Length, endAt - t.Index - t.Length) & " LIMIT " & t.Groups(1).Value & t.Groups(2).Value & " " & s.Substring(endAt)
            t = Regex.Match(s, top, Opts)
        End While
        Return s
    End Function

    ''' <summary>Indexes of the characters of s from a start that are outside quotes, brackets and comments.</summary>
    Private Shared Iterator Function Code(s As String, from As Integer) As IEnumerable(Of Integer)
        Dim i = from
        While i < s.Length
            If s(i) = "'"c OrElse s(i) = "["c Then
                i = s.IndexOf(If(s(i) = "["c, "]"c, "'"c), i + 1)
                If i < 0 Then Return
            ElseIf s(i) = "-"c AndAlso i + 1 < s.Length AndAlso s(i + 1) = "-"c Then
                i = s.IndexOf(vbLf, i)
                If i < 0 Then Return
                Yield i
            Else
                Yield i
            End If
            i += 1
        End While
    End Function

    ''' <summary>The ")" that closes the parenthesis open at from, or the end of s.</summary>
    Private Shared Function FindClose(s As String, from As Integer) As Integer
        Dim depth = 0
        For Each i In Code(s, from)
            If s(i) = "("c Then depth += 1
            If s(i) = ")"c Then
                If depth = 0 Then Return i
                depth -= 1
            End If
        Next
        Return s.Length
    End Function

    ''' <summary>Splits s at sep outside parentheses, quotes and comments (and at blank lines if asked).</summary>
    Private Shared Function SplitTop(s As String, sep As Char, Optional blankLines As Boolean = False) As List(Of String)
        Dim parts As New List(Of String)
        Dim depth = 0, start = 0
        For Each i In Code(s, 0)
            If s(i) = "("c Then depth += 1
            If s(i) = ")"c Then depth -= 1
            If depth = 0 AndAlso (s(i) = sep OrElse blankLines AndAlso s(i) = vbLf AndAlso Regex.IsMatch(s.Substring(i + 1), "^[ \t\r]*\n")) Then
                parts.Add(s.Substring(start, i - start))
                start = i + 1
            End If
        Next
        parts.Add(s.Substring(start))
        Return parts.Select(Function(p) Regex.Replace(p, "^(\s|--[^\n]*\n)+", "").Trim).Where(Function(p) p <> "").ToList
    End Function
End Class
