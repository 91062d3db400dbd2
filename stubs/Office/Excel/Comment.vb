' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the Comment object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class Comment

        Public Property Shape As Shape

    End Class

End Namespace
