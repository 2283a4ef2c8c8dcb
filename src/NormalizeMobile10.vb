''' <summary>
''' Fills in the normalized mobile number for each CarteFidel row whose mobile is non-empty and was
''' modified on or after LastPhoneNormalization, then saves all changes in one submit. nbrItems
''' comes from a separate Count query run before the loop, and the function returns Nothing on
''' success or the exception message on failure.
''' </summary>
Public Class NormalizeMobile10
    Public Shared Function Start(LastPhoneNormalization As Date, ByRef nbrItems As Integer) As String
        Try
            Using dc As New dcSplioDataContext(gCxString)
                ' J'augmente le timeout de la connexion
                dc.CommandTimeout = 600
                Dim lstCst = From f In dc.CarteFidel _
                            Where f.mobile.Length <> 0 AndAlso f.dateModif >= LastPhoneNormalization _
                            Select f
                nbrItems = lstCst.Count
                For Each f In lstCst
                    f.mobileNorm = Syvoza.slTools.cTools.NormalizeTel(f.mobile)
                Next
                ' Je sauve les changements
                dc.SubmitChanges()
            End Using
            Return Nothing
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

End Class
