Namespace Galtario.Data

    ''' <summary>
    ''' Expands SQL code once per table row. A parameter takes the value of the column of its
    ''' name, else the context value, else for rownum the row number, else NULL.
    ''' </summary>
    Friend NotInheritable Class DbQueryBuilderTableSqlCode
        Implements IDbQueryBuilderTableProcedure

        Private ReadOnly _Server As DbServer
        Private ReadOnly _Code As String
        Private ReadOnly _FieldColumns As IDictionary(Of String, Integer)
        Private ReadOnly _ContextValues As IDictionary(Of String, Object)

        Friend Sub New(server As DbServer, code As String, fieldColumns As IDictionary(Of String, Integer),
                       contextValues As IDictionary(Of String, Object))
            _Server = server
            _Code = code
            _FieldColumns = fieldColumns
            _ContextValues = contextValues
        End Sub

        Public Function GetCommand(data As Object(,), row As Integer, inverseArray As Boolean) As DbQueryCommand Implements IDbQueryBuilderTableProcedure.GetCommand
            Return DbQueryBuilderSqlCode.GetCommand(_Server, _Code,
                DbQueryBuilder.GetRowValueGetter(data, row, inverseArray, _FieldColumns, _ContextValues))
        End Function

    End Class

End Namespace
