' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the HeaderFooter object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class HeaderFooter
    End Class

End Namespace
