' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the Font object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class Font

        Public Property Bold As Object

        Public Property Size As Object

    End Class

End Namespace
