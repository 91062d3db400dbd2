' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the Characters object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class Characters
        Public Property Font As New Font

        Public Property Text As String = ""
    End Class

End Namespace
