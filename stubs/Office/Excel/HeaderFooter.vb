' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the HeaderFooter object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class HeaderFooter

        Public Property Text As String

    End Class

End Namespace
