' Clears the mail opt-out flag on loyalty cards whose email is not in a CSV embedded in the
' assembly. The CSV is first read into a list of trimmed lines. Every card with a non-empty email
' and the flag set is then checked against that list. Either phase failing appends a message to
' result and returns False.
Imports System.IO
Imports System.Reflection


Public Class Blacklist
    Public Shared Function Process(ByRef errorString As String, ByRef result As String) As Boolean
        Dim blacklist As New List(Of String)
        Dim success = True
        Dim csvPath As String = "RenvaVik.blacklist_mail.csv"
        Dim MyAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim stream As Stream = MyAssembly.GetManifestResourceStream(csvPath)

        Dim lineNumber As Integer = 0
        Try
            Using r As New StreamReader(stream)
                Dim line As String

                While r.EndOfStream = False
                    lineNumber += 1
                    line = r.ReadLine()
                    ' Entries are trimmed, but the check below is exact and case-sensitive.
                    blacklist.Add(line.Trim())
                End While
            End Using
        Catch ex As Exception
            result &= $"Blacklist - Error line {lineNumber}: {ex.Message}" & vbNewLine
            Return False
        End Try

        Using ctxSplio As New dcSplioDataContext(gCxString)
            Try
                Dim activeCards As List(Of CarteFidel) = ctxSplio.CarteFidel.Where(Function(f) f.email.Length <> 0 And f.isMailOptOut).ToList

                For Each carte In activeCards
                    If blacklist.Contains(carte.email.Trim) = False Then
                        ' Runs one UPDATE per card straight against the database, so the change
                        ' bypasses the context's change tracking and needs no SubmitChanges.
                        ctxSplio.ExecuteCommand("UPDATE CarteFidel SET isMailOptOut = 0 WHERE id = {0}", carte.id)
                    End If
                Next

            Catch ex As Exception
                result &= $"Blacklist - Des erreurs se sont produites durant l’exécution {ex.Message}" & vbNewLine
                Return False
            End Try
            result &= "Blacklist - success"
        End Using

        Return True
    End Function

End Class
