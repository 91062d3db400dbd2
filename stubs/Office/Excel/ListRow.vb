' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the ListRow object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>A data row of a table.</summary>
    Public Class ListRow
        Friend _Table As ListObject
        Friend _Index As Integer

        Public Property Range As Range
            Get
                Dim r As Integer = _Table._Area.R1 + _Index
                Return New Range(_Table._Sheet, r, _Table._Area.C1, r, _Table._Area.C2)
            End Get
            Set(value As Range)
            End Set
        End Property

        Public ReadOnly Property Index As Integer
            Get
                Return _Index
            End Get
        End Property

        ''' <summary>Deletes the row, moving the cells below it in the table's columns up.</summary>
        Public Sub Delete()
            Range.Delete(XlDeleteShiftDirection.xlShiftUp)
        End Sub
    End Class

End Namespace
