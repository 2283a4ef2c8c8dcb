' Stand-in for the maker's library Syvoza.slTools: only the members this project calls.
Imports System.Text.RegularExpressions

Namespace slTools

    Public Class cTools
        ''' <summary>
        ''' Gives the 10-digit national form: separators are dropped and a +33 or 0033 prefix
        ''' becomes 0, so "+33 6 12-34.56.78" gives "0612345678".
        ''' </summary>
        Public Shared Function NormalizeTel(tel As String) As String
            Dim digits = Regex.Replace(If(tel, ""), "[^0-9+]", "")
            If digits.StartsWith("+33") Then Return "0" & digits.Substring(3)
            If digits.StartsWith("0033") Then Return "0" & digits.Substring(4)
            Return digits
        End Function
    End Class

    ''' <summary>
    ''' Collects texts and joins them with the separator given to the constructor.
    ''' </summary>
    Public Class cStringSeparator
        Private ReadOnly separator As String
        Private ReadOnly elements As New List(Of String)

        Public Sub New(separator As String)
            Me.separator = separator
        End Sub

        Public Sub AddElement(text As String)
            elements.Add(text)
        End Sub

        Public Function Build() As String
            Return String.Join(separator, elements)
        End Function
    End Class

End Namespace
