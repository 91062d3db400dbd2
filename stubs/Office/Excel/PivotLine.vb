' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the PivotLine object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class PivotLine

        Public Property PivotLineCells As PivotLineCells

    End Class

End Namespace
