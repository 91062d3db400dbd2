Namespace Galtario.WebData

    ''' <summary>
    ''' A table over an array indexed (field, row), as DbLoader.LoadDataToArray returns it.
    ''' </summary>
    Friend NotInheritable Class ObjectTableTransposed
        Inherits ObjectTable

        Friend Sub New(values As Object(,))
            MyBase.New(values)
        End Sub

        ''' <summary>
        ''' Rows run along the second dimension and fields along the first. A 0-based array of 4
        ''' fields by 10 rows gives rows 0 to 9 and columns 0 to 3.
        ''' </summary>
        Public Overrides ReadOnly Property FirstRow As Integer
            Get
                Return Bound(1, False)
            End Get
        End Property

        Public Overrides ReadOnly Property FirstColumn As Integer
            Get
                Return Bound(0, False)
            End Get
        End Property

        Public Overrides ReadOnly Property LastRow As Integer
            Get
                Return Bound(1, True)
            End Get
        End Property

        Public Overrides ReadOnly Property LastColumn As Integer
            Get
                Return Bound(0, True)
            End Get
        End Property

        ''' <summary>
        ''' Swaps the indices back, so callers keep asking for (row, column) on either table type.
        ''' </summary>
        Public Overrides Function GetValue(row As Integer, column As Integer) As Object
            Return _Values(column, row)
        End Function

    End Class

End Namespace
