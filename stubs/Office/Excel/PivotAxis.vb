' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the PivotAxis object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class PivotAxis

        Public Property PivotLines As PivotLines

    End Class

End Namespace
