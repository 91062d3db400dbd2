' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the ListColumns object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>The columns of a table.</summary>
    Public Class ListColumns
        Implements IEnumerable

        Friend _Table As ListObject

        Default Public ReadOnly Property _Default(Index As Object) As ListColumn
            Get
                Return CType(ItemAt(Index), ListColumn)
            End Get
        End Property

        ''' <summary>Inserts a column at Position (1-based; at the end when missing), moving the cells of
        ''' the table's rows to the right.</summary>
        Public Function Add(Optional Position As Object = Nothing) As ListColumn
            Dim lo As ListObject = _Table
            Dim index As Integer = If(IsMissing(Position), Count + 1, CInt(Position))
            Dim column As Integer = lo._Area.C1 + index - 1
            lo._Sheet.Shift(New Area(lo._Area.R1, column, lo._Area.R2, column), False, True)
            If column > lo._Area.C2 Then lo._Area = New Area(lo._Area.R1, lo._Area.C1, lo._Area.R2, column)
            ListObjects.FixHeaders(lo)
            Return _Default(index)
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return _Table._Area.Columns
            End Get
        End Property

        Friend ReadOnly Property Items As List(Of Object)
            Get
                Return Enumerable.Range(1, Count).Select(Function(i) CObj(New ListColumn With {._Table = _Table, ._Index = i})).ToList()
            End Get
        End Property

        Friend Function ItemAt(index As Object) As Object
            Return FindItem(Items, index)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator()
        End Function
    End Class

End Namespace
