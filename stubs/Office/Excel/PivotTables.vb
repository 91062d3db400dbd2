' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the PivotTables object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>The pivot tables of a worksheet.</summary>
    Public Class PivotTables
        Inherits ItemList

        Friend _Sheet As Worksheet

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Public Function Item(Index As Object) As PivotTable
            Return CType(ItemAt(Index), PivotTable)
        End Function
    End Class

End Namespace
