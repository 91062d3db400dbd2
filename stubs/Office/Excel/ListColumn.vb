' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the ListColumn object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class ListColumn

        Public Property DataBodyRange As Range

        Public Property Index As Integer

        Public Property Name As String

        Public Property Range As Range

        Public Property TotalsCalculation As XlTotalsCalculation

    End Class

End Namespace
