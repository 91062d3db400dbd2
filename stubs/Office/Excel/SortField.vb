' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the SortField object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class SortField

        Public Property DataOption As XlSortDataOption

        Public Property Key As Range

        Public Property Order As XlSortOrder

        Public Property SortOn As XlSortOn

    End Class

End Namespace
