Namespace Galtario.WebData

    ''' <summary>
    ''' A table over an Excel value array indexed (row, column).
    ''' </summary>
    Friend Class ObjectTable
        Implements IObjectTable

        ''' <summary>
        ''' Holds the array as given; ObjectTableTransposed reads this same field with the two
        ''' dimensions swapped.
        ''' </summary>
        Protected ReadOnly _Values As Object(,)

        Friend Sub New(values As Object(,))
            _Values = values
        End Sub

        ''' <summary>
        ''' Dimension 0 is the array's first index and 1 its second. A Nothing or zero-length array
        ''' gives -1 for every bound, so ConvertTable sees FirstRow &lt; 0 and returns an empty
        ''' string. For example, a 1-based array of 3 rows by 2 columns gives FirstRow 1, LastRow 3,
        ''' FirstColumn 1 and LastColumn 2.
        ''' </summary>
        Protected Function Bound(dimension As Integer, upper As Boolean) As Integer
            If _Values Is Nothing OrElse _Values.Length = 0 Then Return -1
            Return If(upper, _Values.GetUpperBound(dimension), _Values.GetLowerBound(dimension))
        End Function

        Public Overridable ReadOnly Property FirstRow As Integer Implements IObjectTable.FirstRow
            Get
                Return Bound(0, False)
            End Get
        End Property

        Public Overridable ReadOnly Property FirstColumn As Integer Implements IObjectTable.FirstColumn
            Get
                Return Bound(1, False)
            End Get
        End Property

        Public Overridable ReadOnly Property LastRow As Integer Implements IObjectTable.LastRow
            Get
                Return Bound(0, True)
            End Get
        End Property

        Public Overridable ReadOnly Property LastColumn As Integer Implements IObjectTable.LastColumn
            Get
                Return Bound(1, True)
            End Get
        End Property

        ''' <summary>
        ''' The indices are array indices, not offsets from FirstRow, so callers loop from FirstRow
        ''' to LastRow. An index outside the bounds throws IndexOutOfRangeException.
        ''' </summary>
        Public Overridable Function GetValue(row As Integer, column As Integer) As Object Implements IObjectTable.GetValue
            Return _Values(row, column)
        End Function

    End Class

End Namespace
