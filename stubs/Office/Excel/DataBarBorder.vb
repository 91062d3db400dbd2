' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the DataBarBorder object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class DataBarBorder

        Public Property [Type] As XlDataBarBorderType

    End Class

End Namespace
