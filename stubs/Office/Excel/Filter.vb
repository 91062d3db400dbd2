' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the Filter object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>The criteria on one column: Criteria1, with Criteria2 for xlAnd/xlOr, or a list of
    ''' shown texts for xlFilterValues.</summary>
    Public Class Filter
        Public Property Criteria1 As Object

        Public Property Criteria2 As Object

        Public Property [On] As Boolean

        Public Property [Operator] As XlAutoFilterOperator

        Friend Function Matches(value As Object) As Boolean
            Select Case [Operator]
                Case XlAutoFilterOperator.xlFilterValues
                    Dim text As String = FormatText(value, "General")
                    Return CType(Criteria1, Array).Cast(Of Object).Any(Function(c) String.Equals(CStr(c).TrimStart("="c), text, StringComparison.CurrentCultureIgnoreCase))
                Case XlAutoFilterOperator.xlAnd
                    Return MatchesCriteria(value, Criteria1) AndAlso (IsMissing(Criteria2) OrElse MatchesCriteria(value, Criteria2))
                Case XlAutoFilterOperator.xlOr
                    Return MatchesCriteria(value, Criteria1) OrElse MatchesCriteria(value, Criteria2)
            End Select
            Return MatchesCriteria(value, Criteria1)
        End Function
    End Class

End Namespace
