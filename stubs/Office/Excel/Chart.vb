' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the Chart object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class Chart

        Public Property Name As String

    End Class

End Namespace
