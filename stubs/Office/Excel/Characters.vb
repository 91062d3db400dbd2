' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the Characters object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class Characters

        Public Property Font As Font

    End Class

End Namespace
