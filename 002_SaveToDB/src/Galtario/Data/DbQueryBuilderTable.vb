Imports SaveToDB

Namespace Galtario.Data

    ''' <summary>
    ''' Saves rows of a table or updatable view: INSERT for new rows, UPDATE and DELETE by the key
    ''' fields read from the loaded rows. The key fields are the primary key, else the identity
    ''' fields, else every loaded field that is not computed.
    ''' </summary>
    Friend Class DbQueryBuilderTable
        Inherits DbQueryBuilder

        Protected ReadOnly _QueryObject As String
        Protected ReadOnly _Fields As IList(Of DbFieldInfo)
        Protected ReadOnly _FieldColumns As IDictionary(Of String, Integer)
        Private ReadOnly _LoadedFieldColumns As IDictionary(Of String, Integer)
        Private ReadOnly _ContextValues As IDictionary(Of String, Object)
        Private ReadOnly _InsertIdentity As Boolean

        ''' <param name="fieldColumns">Field name to column of the table array.</param>
        ''' <param name="loadedFieldColumns">Field name to column of the loaded array.</param>
        ''' <param name="contextValues">Values of fields that are not table columns (inserts only).</param>
        ''' <param name="insertIdentity">Identity fields are inserted too.</param>
        Friend Sub New(server As DbServer, queryObject As String, fields As IList(Of DbFieldInfo),
                       fieldColumns As IDictionary(Of String, Integer),
                       loadedFieldColumns As IDictionary(Of String, Integer),
                       contextValues As IDictionary(Of String, Object),
                       insertIdentity As Boolean)
            MyBase.New(server)
            _QueryObject = queryObject
            _Fields = fields
            _FieldColumns = fieldColumns
            _LoadedFieldColumns = loadedFieldColumns
            _ContextValues = contextValues
            _InsertIdentity = insertIdentity
        End Sub

        ''' <summary>
        ''' Empty values are inserted as NULL instead of being left to the column defaults.
        ''' </summary>
        Friend Property InsertNulls As Boolean

#Region " Statements "

        Public Overrides Sub InsertQuery(data As Object(,), row As Integer)
            Dim command = GetInsertCommand(data, row, " ")
            If command IsNot Nothing Then _Commands.Add(command)
        End Sub

        ''' <summary>
        ''' Sets every saved field that is a table column, including changed key values.
        ''' </summary>
        Public Overrides Sub UpdateQuery(data As Object(,), row As Integer, loadedData As Object(,), loadedRow As Integer)
            Dim command = New DbQueryCommand(_Server).Append("UPDATE ").Append(_QueryObject).Append(" SET ")
            Dim count = 0
            For Each field In _Fields
                If Not IsSaved(field) OrElse field.IsIdentity OrElse Not _FieldColumns.ContainsKey(field.Name) Then Continue For
                If count > 0 Then command.Append(", ")
                command.AppendName(field.Name).Append(" = ").AppendValue(GetValue(data, row, _FieldColumns(field.Name)), field)
                count += 1
            Next
            If count = 0 Then Return
            _Commands.Add(AppendKeyCondition(command, loadedData, loadedRow))
        End Sub

        Public Overrides Sub DeleteQuery(loadedData As Object(,), loadedRow As Integer)
            Dim command = New DbQueryCommand(_Server).Append("DELETE FROM ").Append(_QueryObject)
            _Commands.Add(AppendKeyCondition(command, loadedData, loadedRow))
        End Sub

        ''' <summary>
        ''' Returns Nothing when the row has no value to insert. An empty identity value is left
        ''' to the server.
        ''' </summary>
        Protected Function GetInsertCommand(data As Object(,), row As Integer, separator As String) As DbQueryCommand
            Dim names = New DbQueryCommand(_Server)
            Dim values = New DbQueryCommand(_Server)
            Dim count = 0
            For Each field In _Fields
                If Not IsSaved(field) OrElse (field.IsIdentity AndAlso Not _InsertIdentity) Then Continue For
                Dim value As Object = Nothing
                If Not TryGetFieldValue(data, row, field.Name, value) Then Continue For
                If DbQueryCommand.IsNullValue(value) AndAlso (Not InsertNulls OrElse field.IsIdentity) Then Continue For
                If count > 0 Then
                    names.Append(", ")
                    values.Append(", ")
                End If
                names.AppendName(field.Name)
                values.AppendValue(value, field)
                count += 1
            Next
            If count = 0 Then Return Nothing
            Return New DbQueryCommand(_Server).Append("INSERT INTO ").Append(_QueryObject).Append(" (").AppendCommand(names).
                Append(")").Append(separator).Append("VALUES (").AppendCommand(values).Append(")")
        End Function

        Protected Function TryGetFieldValue(data As Object(,), row As Integer, name As String, ByRef value As Object) As Boolean
            Dim column As Integer
            If _FieldColumns.TryGetValue(name, column) Then
                value = GetValue(data, row, column)
                Return True
            End If
            Return TryGetNamedValue(_ContextValues, name, value)
        End Function

        Protected Function GetValue(data As Object(,), row As Integer, column As Integer) As Object
            Return If(InverseArray, data(column, row), data(row, column))
        End Function

        Protected Shared Function IsSaved(field As DbFieldInfo) As Boolean
            Return Not field.IsComputed AndAlso Not field.DoNotSave
        End Function

        Private Function AppendKeyCondition(command As DbQueryCommand, loadedData As Object(,), loadedRow As Integer) As DbQueryCommand
            Dim keys = GetKeyFields(_Fields, _LoadedFieldColumns)
            command.Append(" WHERE ")
            For i = 0 To keys.Count - 1
                If i > 0 Then command.Append(" AND ")
                command.AppendCondition(keys(i).Name, GetValue(loadedData, loadedRow, _LoadedFieldColumns(keys(i).Name)), keys(i))
            Next
            Return command
        End Function

        ''' <summary>
        ''' The primary key fields among the given columns, else the identity fields, else every
        ''' field there that is not computed.
        ''' </summary>
        Private Shared Function GetKeyFields(fields As IList(Of DbFieldInfo), columns As IDictionary(Of String, Integer)) As IList(Of DbFieldInfo)
            Dim present = fields.Where(Function(f) columns.ContainsKey(f.Name)).ToList()
            Dim keys = present.Where(Function(f) f.IsPrimaryKey).ToList()
            If keys.Count = 0 Then keys = present.Where(Function(f) f.IsIdentity).ToList()
            If keys.Count = 0 Then keys = present.Where(Function(f) Not f.IsComputed).ToList()
            Return keys
        End Function

#End Region

    End Class

End Namespace
