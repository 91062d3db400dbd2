' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the Icon object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class Icon

        Public Property Index As Integer

        Public Property Parent As IconSet

    End Class

End Namespace
