' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the ColorScaleCriterion object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class ColorScaleCriterion

        Public Property FormatColor As New FormatColor

        Public Property [Type] As XlConditionValueTypes

        Public Property Value As Object

    End Class

End Namespace
