Namespace Galtario.Data

    ''' <summary>
    ''' Builds the SQL that saves table rows, fed row by row from Excel value arrays whose first
    ''' row holds the column names.
    ''' </summary>
    Friend Interface IDbQueryBuilder

        Sub InsertQuery(data As Object(,), row As Integer)

        Sub UpdateQuery(data As Object(,), row As Integer, loadedData As Object(,), loadedRow As Integer)

        Sub DeleteQuery(loadedData As Object(,), loadedRow As Integer)

        ''' <summary>
        ''' True when any statement has been built.
        ''' </summary>
        ReadOnly Property HasData As Boolean

        ''' <summary>
        ''' All statements as SQL text; "-- There are no rows to save" when there are none.
        ''' </summary>
        Function Query() As String

        ''' <summary>
        ''' Commands executed as a batch instead of Query; Nothing for SQL builders.
        ''' </summary>
        ReadOnly Property BatchCommands As IList(Of String)

        ''' <summary>
        ''' The arrays are indexed (column, row) instead of (row, column).
        ''' </summary>
        Property InverseArray As Boolean

    End Interface

End Namespace
