' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the Border object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class Border
    End Class

End Namespace
