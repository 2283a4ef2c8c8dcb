' Stand-in for SQL Server: the T-SQL functions that the project's statements use, for SQLite.
Imports System.Globalization
Imports Mono.Data.Sqlite

Public Module SqlValues
    ''' <summary>Dates are stored as text in this one form, so that SQLite compares them in order, and
    ''' rounded to 1/300 s as DATETIME is, so that a value read back compares equal.</summary>
    Public Function FormatDate(d As Date) As String
        d = d.Date.AddTicks(CLng(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)) * 100000 \ 3)
        Return d.ToString(If(d.Millisecond = 0, "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.fff"), CultureInfo.InvariantCulture)
    End Function

    Public Function ToDate(value As Object) As Date
        If TypeOf value Is Date Then Return value
        Return Date.Parse(CStr(value), CultureInfo.InvariantCulture)
    End Function

    ''' <summary>A value as SQLite stores it: dates as text, booleans as 0/1, decimals as reals.</summary>
    Public Function ToSqlite(value As Object) As Object
        If value Is Nothing Then Return DBNull.Value
        If TypeOf value Is Date Then Return FormatDate(value)
        If TypeOf value Is Boolean Then Return If(value, 1, 0)
        If TypeOf value Is Decimal Then Return CDbl(value)
        Return value
    End Function

    Public Function SqlConvert(type As String, value As Object) As Object
        If value Is DBNull.Value Then Return value
        Dim t = type.ToUpperInvariant
        If t.Contains("INT") Then Return If(TypeOf value Is String, Long.Parse(value, CultureInfo.InvariantCulture), CLng(Math.Truncate(CDbl(value))))
        If t = "BIT" Then Return If(CDbl(value) <> 0, 1, 0)
        If t.StartsWith("DATE") OrElse t.Contains("TIME") Then Return FormatDate(If(t = "DATE", ToDate(value).Date, ToDate(value)))
        If t.Contains("CHAR") Then Return System.Convert.ToString(value, CultureInfo.InvariantCulture)
        Return System.Convert.ToDouble(value, CultureInfo.InvariantCulture)
    End Function

    Public Function SqlDateAdd(part As String, n As Long, d As Date) As Date
        Select Case part.ToLowerInvariant
            Case "year", "yy", "yyyy" : Return d.AddYears(n)
            Case "month", "mm", "m" : Return d.AddMonths(n)
            Case "day", "dd", "d", "dayofyear", "dy", "y" : Return d.AddDays(n)
            Case "hour", "hh" : Return d.AddHours(n)
            Case "minute", "mi", "n" : Return d.AddMinutes(n)
            Case "second", "ss", "s" : Return d.AddSeconds(n)
            Case Else : Return d.AddMilliseconds(n)
        End Select
    End Function
End Module

<SqliteFunction(Name:="GETDATE", Arguments:=0, FuncType:=FunctionType.Scalar)>
Public Class GetDateFunction
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        Return FormatDate(Now)
    End Function
End Class

<SqliteFunction(Name:="LEN", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class LenFunction
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        If args(0) Is DBNull.Value Then Return args(0)
        Return CStr(args(0)).TrimEnd(" "c).Length
    End Function
End Class

''' <summary>CONVERT('Type', value): the statement's type name is quoted when it is rewritten.</summary>
<SqliteFunction(Name:="CONVERT", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Public Class ConvertFunction
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        Return SqlConvert(args(0), args(1))
    End Function
End Class

<SqliteFunction(Name:="DATEADD", Arguments:=3, FuncType:=FunctionType.Scalar)>
Public Class DateAddFunction
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        If args(2) Is DBNull.Value Then Return args(2)
        Return FormatDate(SqlDateAdd(args(0), CLng(args(1)), ToDate(args(2))))
    End Function
End Class
