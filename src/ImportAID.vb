' Three importers read semicolon-separated CSV files embedded in the assembly and apply them to
' loyalty cards through a dcSplioDataContext opened on gCxString. Each skips the first line as a
' header and matches column 0 against a card's numInterne. ImportAID3 rewrites the two opt-out
' flags of existing cards. ImportAID2 and ImportAID create cards through AddFidel for unknown
' numbers, and ImportAID also updates known customers by id. Each Process appends progress text to
' result by reference and returns whether it finished; the two creating importers also fill
' errorString.
Imports Syvoza.slTools
Imports System.IO
Imports System.Reflection

''' <summary>
''' Row layout is number, optin and mail optin. An empty or "0" value sets the matching opt-out
''' flag, and any other value clears it: row "123;1;0" leaves isOptOut False and sets isMailOptOut
''' True. Rows whose number has no card are passed over and not counted.
''' </summary>
Public Class ImportAID3
    Private Shared newFidels As Integer = 0
    Private Shared idMagWeb As Integer = 259
    Public Shared Function Process(ByRef errorString As String, ByRef result As String) As Boolean
        Dim lineNumber As Integer = 0
        Dim line As String

        Dim success = True
        Dim nbMaj = 0

        Dim csvPath As String = "RenvaVik.export_aid_subscriptions.csv"
        Dim MyAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim stream As Stream = MyAssembly.GetManifestResourceStream(csvPath)

        Using ctxSplio As New dcSplioDataContext(gCxString)
            Using r As New StreamReader(stream)



                While r.EndOfStream = False
                    line = r.ReadLine()
                    Dim col = line.Split(";")

                    lineNumber += 1
                    If lineNumber = 1 Then
                        Continue While
                    End If

                    Try
                        ' Queries the database once per row. A row with fewer than three fields
                        ' throws when the missing column is read, and the Catch then ends the
                        ' whole import.
                        Dim f = ctxSplio.CarteFidel.FirstOrDefault(Function(x) x.numInterne = col(0))

                        If f IsNot Nothing Then
                            If col(1) = "" OrElse col(1) = "0" Then
                                f.isOptOut = True
                            Else
                                f.isOptOut = False
                            End If

                            If col(2) = "" OrElse col(2) = "0" Then
                                f.isMailOptOut = True
                            Else
                                f.isMailOptOut = False
                            End If
                            ' Each row is committed on its own, so rows before a failing row stay
                            ' saved even though Process returns False.
                            ctxSplio.SubmitChanges()
                            nbMaj += 1
                        End If
                    Catch ex As Exception
                        result &= $"Fatal - Erreur ligne {lineNumber} : {ex.Message}" & vbNewLine
                        Return False
                    End Try
                End While
                If success = False Then
                    result &= $"Import AID 3 - Des erreurs se sont produites durant l'analyse du fichier{vbNewLine}"
                    Return success
                End If

                result &= $"Import AID 3 - {nbMaj} clients ont été modifies"
            End Using
        End Using

        Return success
    End Function
End Class
''' <summary>
''' Adds a card for each unknown number whose column 1 is empty, using column 2 as the email and
''' idMagWeb as the store. An unknown number with a non-empty column 1 is skipped without a message.
''' </summary>
Public Class ImportAID2

    Private Shared newFidels As Integer = 0
    Private Shared idMagWeb As Integer = 259
    Public Shared Function Process(ByRef errorString As String, ByRef result As String) As Boolean
        Dim lineNumber As Integer = 0
        newFidels = 0
        Dim line As String
        Dim splitLine As String()

        Dim success = True

        Dim csvPath As String = "SplioExport.import_contacts_splio.csv"
        Dim MyAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim stream As Stream = MyAssembly.GetManifestResourceStream(csvPath)

        Dim sErrors As New cStringSeparator(Environment.NewLine)

        Using ctxSplio As New dcSplioDataContext(gCxString)
            ' Numbers are loaded once and not refreshed after AddFidel, so a number repeated in
            ' the file passes this check on each occurrence.
            Dim existingCarte As List(Of String) = ctxSplio.CarteFidel.Select(Function(f) f.numInterne).ToList
            result &= $"Import - lecture de {existingCarte.Count} cartes{vbNewLine}"
            Dim newId As Integer?
            Using r As New StreamReader(stream)

                While r.EndOfStream = False
                    line = r.ReadLine()
                    splitLine = line.Split(";")

                    lineNumber += 1
                    If lineNumber = 1 Then
                        ' Nothing else is added to sErrors in this method, so errorString ends up
                        ' holding only the header.
                        sErrors.AddElement(line)
                        Continue While
                    End If

                    Try
                        If existingCarte.Contains(splitLine(0)) Then
                            result &= $"Import- Existant: {splitLine(0)}" & vbNewLine
                        Else
                            If String.IsNullOrEmpty(splitLine(1)) Then
                                result &= $"Import- Ajout: {splitLine(0)}" & vbNewLine
                                ' Column 0 is passed twice, as the eighth and twenty-first
                                ' arguments, and column 2 is passed seventeenth; the date is
                                ' formatted yyyy-MM-dd.
                                ctxSplio.AddFidel(-1, idMagWeb, 0, "", "", "", "", splitLine(0), "", "", "", "", 0, 0, Now.ToString("yyyy-MM-dd"), "Import depuis Splio", splitLine(2), 0, 0, 0, splitLine(0), 0, newId)
                                newFidels += 1
                            End If
                        End If

                    Catch ex As Exception
                        result &= $"Fatal - Erreur ligne {lineNumber} : {ex.Message}" & vbNewLine
                        Return False
                    End Try

                End While
                If success = False Then
                    result &= $"Import AID - Des erreurs se sont produites durant l'analyse du fichier{vbNewLine}"
                    Return success
                End If

                errorString = sErrors.Build
                result &= $"Import AID - {newFidels} nouveaux clients ont été importes"
            End Using
        End Using

        Return success
    End Function

End Class
''' <summary>
''' Unlike the other importers, a failing row sets success to False and the loop goes on, so every
''' row is tried. Any failure then returns False before errorString and the totals are written.
''' </summary>
Public Class ImportAID

    Private Shared newFidels As Integer = 0
    Private Shared idMagWeb As Integer = 259
    Public Shared Function Process(ByRef errorString As String, ByRef result As String) As Boolean
        Dim lineNumber As Integer = 0
        newFidels = 0
        Dim line As String
        Dim splitLine As String()
        Dim nbMaj = 0

        Dim success = True

        Dim csvPath As String = "SplioExport.export_aid.csv"
        Dim MyAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim stream As Stream = MyAssembly.GetManifestResourceStream(csvPath)

        Dim sErrors As New cStringSeparator(Environment.NewLine)

        Using ctxSplio As New dcSplioDataContext(gCxString)
            ' Every card entity is loaded once, so the lookups below run in memory and do not see
            ' cards added during this run.
            Dim allCarte As List(Of CarteFidel) = ctxSplio.CarteFidel.ToList
            Dim idFidel As Integer?
            Dim newId As Integer?

            Using r As New StreamReader(stream)

                While r.EndOfStream = False
                    line = r.ReadLine()
                    splitLine = line.Split(";")

                    lineNumber += 1
                    If lineNumber = 1 Then
                        sErrors.AddElement(line)
                        Continue While
                    End If

                    Try
                        If allCarte.Any(Function(x) x.numInterne = splitLine(0)) Then
                            Continue While
                        End If

                        If String.IsNullOrEmpty(splitLine(1)) Then
                            'Add new card
                            ctxSplio.AddFidel(idFidel, idMagWeb, 0, "", "", "", "", splitLine(0), "", "", "", "", 0, 0, Now.ToShortDateString, "", splitLine(2), 0, 0, 0, splitLine(0), 0, newId)
                            newFidels += 1
                        Else
                            ' A non-numeric column 1 makes CInt throw; the row is reported as
                            ' Fatal and the loop continues.
                            Dim idSyvoza = CInt(splitLine(1))
                            Dim fidel = allCarte.FirstOrDefault(Function(x) x.id = idSyvoza)
                            If fidel Is Nothing Then
                                result &= $"Information - Ligne {lineNumber} : client syvoza {idSyvoza} inexistant. Créé !" & vbNewLine
                                ctxSplio.AddFidel(idFidel, idMagWeb, 0, "", "", "", "", splitLine(0), "", "", "", "", 0, 0, Now.ToShortDateString, "", splitLine(2), 0, 0, 0, splitLine(0), 0, newId)
                                newFidels += 1
                                Continue While
                            End If

                            ' Only the card's email is lower-cased, so column 2 must already be
                            ' lower case to match: a stored "Ab" becomes "ab" and is rejected
                            ' against a column value "Ab". A card with no email skips this check.
                            If fidel.email IsNot Nothing AndAlso fidel.email.ToLower <> splitLine(2) Then
                                result &= $"Attention - Erreur correspondance mail ligne {lineNumber} : client syvoza {idSyvoza}. Ligne non créée" & vbNewLine
                                ' Rejected rows follow the header in sErrors, so errorString holds
                                ' them in their original CSV form.
                                sErrors.AddElement(line)
                                Continue While
                            End If

                            Dim mobile As String
                            ' A nine-character number gets a leading zero, so 612345678 becomes
                            ' 0612345678; any other length is passed unchanged.
                            If splitLine(3).Length = 9 Then
                                mobile = "0" & splitLine(3)
                            Else
                                mobile = splitLine(3)
                            End If

                            ctxSplio._SOLLENEX_UpdateFidel_AID(idSyvoza, splitLine(0), mobile)
                            nbMaj += 1
                        End If

                    Catch ex As Exception
                        result &= $"Fatal - Erreur ligne {lineNumber} : {ex.Message}" & vbNewLine
                        success = False

                    End Try
                End While
                If success = False Then
                    result &= $"Import AID - Des erreurs se sont produites durant l'analyse du fichier{vbNewLine}"
                    Return success
                End If

                errorString = sErrors.Build
                result &= $"Import AID - {newFidels} nouveaux clients ont été importes" & vbNewLine &
                     $"{nbMaj} clients ont été mis à jour"
            End Using
        End Using

        Return success
    End Function
End Class
