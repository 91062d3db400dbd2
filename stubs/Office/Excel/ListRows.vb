' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the ListRows object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>The data rows of a table (none while it only has its insert row).</summary>
    Public Class ListRows
        Implements IEnumerable

        Friend _Table As ListObject

        Default Public ReadOnly Property _Default(Index As Object) As ListRow
            Get
                Return CType(ItemAt(Index), ListRow)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                If _Table._IsEmpty Then Return 0
                Return _Table._Area.Rows - 1 - If(_Table._ShowTotals, 1, 0)
            End Get
        End Property

        ''' <summary>Adds a row at Position (at the end when missing), moving the cells below down.</summary>
        Public Function Add(Optional Position As Object = Nothing, Optional AlwaysInsert As Object = Nothing) As ListRow
            Dim lo As ListObject = _Table
            If lo._IsEmpty Then
                lo._IsEmpty = False
                Return _Default(1)
            End If
            Dim index As Integer = If(IsMissing(Position), Count + 1, CInt(Position))
            Dim row As Integer = lo._Area.R1 + index
            Dim last As Integer = lo._Area.R2
            lo._Sheet.Shift(New Area(row, lo._Area.C1, row, lo._Area.C2), True, True)
            If row > last Then lo._Area = New Area(lo._Area.R1, lo._Area.C1, last + 1, lo._Area.C2)
            Return _Default(index)
        End Function

        Friend ReadOnly Property Items As List(Of Object)
            Get
                Return Enumerable.Range(1, Count).Select(Function(i) CObj(New ListRow With {._Table = _Table, ._Index = i})).ToList()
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
