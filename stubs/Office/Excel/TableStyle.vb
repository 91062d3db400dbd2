' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the TableStyle object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class TableStyle

        Public Property Name As String

    End Class

End Namespace
