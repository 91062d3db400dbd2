' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the ListRow object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class ListRow

        Public Property Range As Range

    End Class

End Namespace
