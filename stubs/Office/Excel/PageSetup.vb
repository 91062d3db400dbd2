' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the PageSetup object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class PageSetup

        Public Property EvenPage As New Page

        Public Property FirstPage As New Page

        Public Property FitToPagesTall As Object

        Public Property FitToPagesWide As Object

        Public Property PrintArea As String

        Public Property Zoom As Object

    End Class

End Namespace
