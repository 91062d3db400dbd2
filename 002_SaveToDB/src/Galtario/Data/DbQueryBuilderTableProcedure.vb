Imports SaveToDB

Namespace Galtario.Data

    ''' <summary>
    ''' Builds one routine call per table row. A parameter takes the value of the column of its
    ''' name, else the context value, else for rownum the row number, else NULL.
    ''' </summary>
    Friend NotInheritable Class DbQueryBuilderTableProcedure
        Implements IDbQueryBuilderTableProcedure

        Private ReadOnly _Server As DbServer
        Private ReadOnly _ExecuteFormat As String
        Private ReadOnly _QueryObject As String
        Private ReadOnly _Parameters As IList(Of DbParameterInfo)
        Private ReadOnly _FieldColumns As IDictionary(Of String, Integer)
        Private ReadOnly _ContextValues As IDictionary(Of String, Object)

        ''' <param name="typeName">The routine type; its execute format is already given.</param>
        Friend Sub New(server As DbServer, executeFormat As String, queryObject As String, typeName As String,
                       parameters As IList(Of DbParameterInfo),
                       fieldColumns As IDictionary(Of String, Integer),
                       contextValues As IDictionary(Of String, Object))
            _Server = server
            _ExecuteFormat = executeFormat
            _QueryObject = queryObject
            _Parameters = parameters
            _FieldColumns = fieldColumns
            _ContextValues = contextValues
        End Sub

        Public Function GetCommand(data As Object(,), row As Integer, inverseArray As Boolean) As DbQueryCommand Implements IDbQueryBuilderTableProcedure.GetCommand
            Return DbQueryBuilderProcedure.GetCommand(_Server, _ExecuteFormat, _QueryObject, _Parameters,
                DbQueryBuilder.GetRowValueGetter(data, row, inverseArray, _FieldColumns, _ContextValues))
        End Function

    End Class

End Namespace
