' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the Page object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class Page
    End Class

End Namespace
