' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the PivotLines object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class PivotLines
        Inherits ItemList
    End Class

End Namespace
