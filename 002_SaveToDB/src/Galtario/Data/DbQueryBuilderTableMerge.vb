Imports SaveToDB

Namespace Galtario.Data

    ''' <summary>
    ''' Merges every row of a table into a target table: a row whose primary key exists updates
    ''' that row, any other row is inserted (INSERT … ON CONFLICT on PostgreSQL, INSERT … ON
    ''' DUPLICATE KEY UPDATE on MySQL). Empty cells are written as NULL.
    ''' </summary>
    Friend NotInheritable Class DbQueryBuilderTableMerge
        Inherits DbQueryBuilderTable

        Private ReadOnly _Separator As String

        ''' <param name="ignoreLegacyParams">Context values do not fill target fields that are not table columns.</param>
        ''' <param name="generateSingleLineSql">Each statement is written on one line.</param>
        ''' <param name="rowCount">The number of rows that will be merged.</param>
        ''' <param name="reserved">Not used by any caller.</param>
        Friend Sub New(server As DbServer, queryObject As String, fields As IList(Of DbFieldInfo),
                       fieldColumns As IDictionary(Of String, Integer),
                       contextValues As IDictionary(Of String, Object),
                       ignoreLegacyParams As Boolean, generateSingleLineSql As Boolean,
                       rowCount As Integer, reserved As Boolean)
            MyBase.New(server, queryObject, fields, fieldColumns, Nothing,
                       If(ignoreLegacyParams, Nothing, contextValues), True)
            _Separator = If(generateSingleLineSql, " ", vbCrLf)
            _Commands.Capacity = Math.Max(rowCount, 0)
            InsertNulls = True
        End Sub

        Public Overrides Sub InsertQuery(data As Object(,), row As Integer)
            Dim command = GetInsertCommand(data, row, _Separator)
            If command Is Nothing Then Return
            Dim keys = _Fields.Where(Function(f) f.IsPrimaryKey).ToList()
            Dim value As Object = Nothing
            Dim updates = _Fields.Where(Function(f) IsSaved(f) AndAlso Not f.IsPrimaryKey AndAlso Not f.IsIdentity AndAlso
                                            TryGetFieldValue(data, row, f.Name, value)).ToList()
            If _Server.ServerType = DbServerType.MySQL Then
                If updates.Count = 0 Then updates = keys
                If updates.Count > 0 Then command.Append(_Separator).Append("ON DUPLICATE KEY UPDATE ")
                For i = 0 To updates.Count - 1
                    If i > 0 Then command.Append(", ")
                    command.AppendName(updates(i).Name).Append(" = VALUES(").AppendName(updates(i).Name).Append(")")
                Next
            ElseIf keys.Count > 0 Then
                command.Append(_Separator).Append("ON CONFLICT (")
                For i = 0 To keys.Count - 1
                    If i > 0 Then command.Append(", ")
                    command.AppendName(keys(i).Name)
                Next
                If updates.Count = 0 Then
                    command.Append(") DO NOTHING")
                Else
                    command.Append(") DO UPDATE SET ")
                    For i = 0 To updates.Count - 1
                        If i > 0 Then command.Append(", ")
                        command.AppendName(updates(i).Name).Append(" = EXCLUDED.").AppendName(updates(i).Name)
                    Next
                End If
            End If
            _Commands.Add(command)
        End Sub

        ''' <summary>
        ''' A merge inserts or updates every row; it is never asked to update or delete one.
        ''' </summary>
        Public Overrides Sub UpdateQuery(data As Object(,), row As Integer, loadedData As Object(,), loadedRow As Integer)
            Throw New NotSupportedException()
        End Sub

        Public Overrides Sub DeleteQuery(loadedData As Object(,), loadedRow As Integer)
            Throw New NotSupportedException()
        End Sub

    End Class

End Namespace
