' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the PivotCell object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class PivotCell

        Public Property ColumnItems As PivotItemList

        Public Property DataField As PivotField

        Public Property PivotCellType As XlPivotCellType

        Public Property PivotField As PivotField

        Public Property PivotItem As PivotItem

        Public Property Range As Range

        Public Property RowItems As PivotItemList

    End Class

End Namespace
