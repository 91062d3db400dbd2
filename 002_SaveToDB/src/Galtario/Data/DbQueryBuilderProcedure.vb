Imports System.Globalization
Imports SaveToDB

Namespace Galtario.Data

    ''' <summary>
    ''' Builds one routine call from named values, with the provider's execute format of the
    ''' routine type: {0} is the routine and {1} the argument list.
    ''' </summary>
    Friend NotInheritable Class DbQueryBuilderProcedure
        Implements IDbQueryBuilderProcedure

        Private ReadOnly _Server As DbServer
        Private ReadOnly _ExecuteFormat As String
        Private ReadOnly _QueryObject As String
        Private ReadOnly _Parameters As IList(Of DbParameterInfo)

        ''' <param name="typeName">The routine type; its execute format is already given.</param>
        Friend Sub New(server As DbServer, executeFormat As String, queryObject As String, typeName As String,
                       parameters As IList(Of DbParameterInfo))
            _Server = server
            _ExecuteFormat = executeFormat
            _QueryObject = queryObject
            _Parameters = parameters
        End Sub

        Public Function Query(values As IDictionary(Of String, Object)) As String Implements IDbQueryBuilderProcedure.Query
            Return GetCommand(_Server, _ExecuteFormat, _QueryObject, _Parameters,
                              DbQueryBuilder.GetValueGetter(values)).Register() & vbCrLf
        End Function

        ''' <summary>
        ''' Passes every input parameter, in order, with the value getValue gives for its name
        ''' (Nothing for NULL).
        ''' </summary>
        Friend Shared Function GetCommand(server As DbServer, executeFormat As String, queryObject As String,
                                          parameters As IList(Of DbParameterInfo),
                                          getValue As Func(Of String, Object)) As DbQueryCommand
            Dim arguments = New DbQueryCommand(server)
            Dim count = 0
            For Each parameter In parameters.Where(Function(p) p.IsInputParameter)
                If count > 0 Then arguments.Append(", ")
                arguments.AppendValue(getValue(parameter.Name), parameter)
                count += 1
            Next
            Dim parts = executeFormat.Split(New String() {"{1}"}, 2, StringSplitOptions.None)
            Dim command = New DbQueryCommand(server).Append(String.Format(CultureInfo.InvariantCulture, parts(0), queryObject))
            If parts.Length > 1 Then command.AppendCommand(arguments).Append(String.Format(CultureInfo.InvariantCulture, parts(1), queryObject))
            Return command
        End Function

    End Class

End Namespace
