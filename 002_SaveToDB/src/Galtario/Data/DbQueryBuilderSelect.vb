Imports System.Globalization
Imports SaveToDB

Namespace Galtario.Data

    ''' <summary>
    ''' Builds the SELECT texts of tables and views, with the values written as literals, as
    ''' Excel's command text holds them.
    ''' </summary>
    Friend NotInheritable Class DbQueryBuilderSelect

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Selects the fields that are not skipped, in the parameters dialog or by a DoNotSelect
        ''' handler (* when none is), and filters by the fields that have a non-empty value:
        ''' SELECT * FROM t WHERE a = 1 AND b = 'x'.
        ''' </summary>
        Friend Shared Function SelectQuery(server As DbServer, queryObject As String, fields As IList(Of DbFieldInfo),
                                           values As IDictionary(Of String, Object)) As String
            Dim command = New DbQueryCommand(server).Append("SELECT ")
            If fields.Any(Function(f) f.SkipSelect OrElse f.DoNotSelect) Then
                command.Append(String.Join(", ", fields.Where(Function(f) Not f.SkipSelect AndAlso Not f.DoNotSelect).Select(
                    Function(f) If(f.DataTypeProperties Is Nothing, server.QuoteName(f.Name), f.DataTypeProperties.FormatSelectField(f.Name)))))
            Else
                command.Append("*")
            End If
            command.Append(" FROM ").Append(queryObject)
            Dim getValue = DbQueryBuilder.GetValueGetter(values)
            Dim count = 0
            For Each field In fields
                Dim value = getValue(field.Name)
                If DbQueryCommand.IsNullValue(value) OrElse (TypeOf value Is String AndAlso CStr(value).Length = 0) Then Continue For
                command.Append(If(count = 0, " WHERE ", " AND ")).AppendCondition(field.Name, value, field)
                count += 1
            Next
            Return command.Text
        End Function

        ''' <summary>
        ''' The value list of a field from its value query: the expanded code of a code query, else
        ''' every row of the value query object.
        ''' </summary>
        Friend Shared Function SelectValuesQuery(server As DbServer, queryObject As String, fields As IList(Of DbFieldInfo),
                                                 values As IDictionary(Of String, Object), valueQueryField As DbFieldBaseInfo) As String
            If valueQueryField.ValueQueryType.IsDbCode Then
                Return DbQueryBuilderSqlCode.ExpandDbCodeQuery(server, valueQueryField.ValueQueryCode, values)
            End If
            Return "SELECT * FROM " & server.GetQueryObject(valueQueryField.ValueQuerySchema, valueQueryField.ValueQueryName)
        End Function

        ''' <summary>
        ''' The distinct values of one field, sorted, at most maxRows of them.
        ''' </summary>
        Friend Shared Function SelectFieldValues(server As DbServer, queryObject As String, fieldName As String, maxRows As Integer) As String
            Dim name = server.QuoteName(fieldName)
            Return String.Format(CultureInfo.InvariantCulture, "SELECT DISTINCT {0} FROM {1} ORDER BY {0} LIMIT {2}", name, queryObject, maxRows)
        End Function

    End Class

End Namespace
