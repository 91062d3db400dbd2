' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the IconCriterion object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class IconCriterion

        Public Property Icon As XlIcon

        Public Property [Operator] As Integer

        Public Property [Type] As XlConditionValueTypes

        Public Property Value As Object

    End Class

End Namespace
