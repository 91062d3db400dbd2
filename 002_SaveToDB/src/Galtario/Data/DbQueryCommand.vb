Imports System.Data.Common
Imports System.Globalization
Imports System.Text
Imports SaveToDB

Namespace Galtario.Data

    ''' <summary>
    ''' One SQL statement built by a query builder, held twice: as command text with ? markers and
    ''' its values (what is executed), and as text with the values written as literals (what is
    ''' shown, logged to the SQL debug sheet and exported). Statements handed out as text are
    ''' registered, so that ExecuteNonQuery runs such text with the values as parameters.
    ''' </summary>
    Friend NotInheritable Class DbQueryCommand

        Private ReadOnly _Server As DbServer
        Private ReadOnly _CommandText As New StringBuilder()
        Private ReadOnly _Text As New StringBuilder()
        Private ReadOnly _Values As New List(Of Object)()
        ''' <summary>
        ''' Which values are dates of date fields, passed as DbType.Date: PostgreSQL finds a
        ''' routine by its argument types.
        ''' </summary>
        Private ReadOnly _IsDate As New List(Of Boolean)()

        Friend Sub New(server As DbServer)
            _Server = server
        End Sub

#Region " Properties "

        ''' <summary>
        ''' The statement with ? markers.
        ''' </summary>
        Friend ReadOnly Property CommandText As String
            Get
                Return _CommandText.ToString()
            End Get
        End Property

        ''' <summary>
        ''' The statement with literal values, without the closing semicolon.
        ''' </summary>
        Friend ReadOnly Property Text As String
            Get
                Return _Text.ToString()
            End Get
        End Property

#End Region

#Region " Build "

        ''' <summary>
        ''' Appends SQL text that holds no values.
        ''' </summary>
        Friend Function Append(sql As String) As DbQueryCommand
            _CommandText.Append(sql)
            _Text.Append(sql)
            Return Me
        End Function

        ''' <summary>
        ''' Appends a column name, quoted where the server needs it.
        ''' </summary>
        Friend Function AppendName(name As String) As DbQueryCommand
            Return Append(_Server.QuoteName(name))
        End Function

        ''' <summary>
        ''' Appends a value as a parameter, converted to the field's Excel type when it has one.
        ''' </summary>
        Friend Function AppendValue(value As Object, field As DbFieldBaseInfo) As DbQueryCommand
            Dim properties = If(field Is Nothing, Nothing, field.DataTypeProperties)
            value = ToParameterValue(value, properties)
            _CommandText.Append("?")
            Try
                _Text.Append(_Server.DataTypes.ExcelValueToSqlValue(value, properties, field Is Nothing OrElse field.IsNullable))
            Catch ex As InvalidCastException
                ' A value that does not convert is passed on as it is: shown as text.
                _Text.Append(_Server.DataTypes.ExcelValueToSqlValue(value, Nothing, True))
            End Try
            _Values.Add(value)
            _IsDate.Add(TypeOf value Is DateTime AndAlso properties IsNot Nothing AndAlso properties.ExcelType = DbExcelType.Date)
            Return Me
        End Function

        ''' <summary>
        ''' Appends "name = value", or "name IS NULL" for a missing value.
        ''' </summary>
        Friend Function AppendCondition(name As String, value As Object, field As DbFieldBaseInfo) As DbQueryCommand
            AppendName(name)
            If IsNullValue(value) Then Return Append(" IS NULL")
            Return Append(" = ").AppendValue(value, field)
        End Function

        ''' <summary>
        ''' Appends the markers, literals and values of another command.
        ''' </summary>
        Friend Function AppendCommand(command As DbQueryCommand) As DbQueryCommand
            _CommandText.Append(command._CommandText)
            _Text.Append(command._Text)
            _Values.AddRange(command._Values)
            _IsDate.AddRange(command._IsDate)
            Return Me
        End Function

        Friend Shared Function IsNullValue(value As Object) As Boolean
            Return value Is Nothing OrElse TypeOf value Is DBNull
        End Function

#End Region

#Region " Values "

        ''' <summary>
        ''' Converts an Excel value to the .NET type of the field's data type: numbers, booleans
        ''' and dates from cell values or from their text, Excel date numbers to dates, anything to
        ''' text for text fields. A value that does not convert is passed on as it is, and the
        ''' server reports it.
        ''' </summary>
        Private Shared Function ToParameterValue(value As Object, properties As DbDataTypeProperties) As Object
            If IsNullValue(value) Then Return Nothing
            If properties Is Nothing Then Return value
            Dim excelType = properties.ExcelType
            Try
                Select Case excelType
                    Case DbExcelType.Text, DbExcelType.UniqueString, DbExcelType.Guid
                        Return Convert.ToString(value, CultureInfo.InvariantCulture)
                End Select
                If TypeOf value Is String Then value = DbDataTypes.RibbonValueToExcelValue(CStr(value), excelType)
                If value Is Nothing Then Return Nothing
                Select Case excelType
                    Case DbExcelType.Integer
                        Dim number = Convert.ToInt64(value, CultureInfo.InvariantCulture)
                        Select Case properties.DataType
                            Case "bigint", "int8", "bigserial"
                                Return number
                            Case "smallint", "int2", "smallserial", "tinyint"
                                Return Convert.ToInt16(number)
                            Case Else
                                Return Convert.ToInt32(number)
                        End Select
                    Case DbExcelType.DecimalNumber, DbExcelType.Currency
                        Return Convert.ToDecimal(value, CultureInfo.InvariantCulture)
                    Case DbExcelType.Double
                        Return Convert.ToDouble(value, CultureInfo.InvariantCulture)
                    Case DbExcelType.Boolean
                        Return Convert.ToBoolean(value, CultureInfo.InvariantCulture)
                    Case DbExcelType.Date, DbExcelType.DateTime
                        If TypeOf value Is Double Then Return DateTime.FromOADate(CDbl(value))
                    Case DbExcelType.Time
                        If TypeOf value Is Double Then Return TimeSpan.FromDays(CDbl(value))
                        If TypeOf value Is DateTime Then Return CDate(value).TimeOfDay
                End Select
            Catch ex As InvalidCastException
            Catch ex As OverflowException
            End Try
            Return value
        End Function

#End Region

#Region " Execute "

        ''' <summary>
        ''' Runs SQL text on an open connection. Text made of registered statements runs them one
        ''' by one, with their values as parameters, in one transaction; other text runs as it is.
        ''' </summary>
        Friend Shared Sub ExecuteNonQuery(connection As DbConnection, query As String)
            Dim commands = FindCommands(query)
            If commands Is Nothing Then
                Using command = DbSqlConnect.CreateCommand(connection, query)
                    command.ExecuteNonQuery()
                End Using
                Return
            End If
            Using transaction = connection.BeginTransaction()
                For Each statement In commands
                    Using command = DbSqlConnect.CreateCommand(connection, statement.CommandText)
                        command.Transaction = transaction
                        For i = 0 To statement._Values.Count - 1
                            Dim parameter = command.CreateParameter()
                            parameter.Value = If(statement._Values(i), DBNull.Value)
                            If statement._IsDate(i) Then parameter.DbType = DbType.Date
                            command.Parameters.Add(parameter)
                        Next
                        command.ExecuteNonQuery()
                    End Using
                Next
                transaction.Commit()
            End Using
        End Sub

        Private Shared ReadOnly _Registered As New Dictionary(Of String, DbQueryCommand)(StringComparer.Ordinal)
        Private Shared ReadOnly _RegisteredOrder As New Queue(Of String)()
        Private Shared _RegisteredMaxLength As Integer

        ''' <summary>
        ''' The number of statements kept for FindCommands; the oldest go first.
        ''' </summary>
        Private Const RegisteredLimit As Integer = 100000

        ''' <summary>
        ''' Returns the text of the statement with its closing semicolon, and keeps the statement
        ''' for FindCommands.
        ''' </summary>
        Friend Function Register() As String
            Dim key = Text & ";"
            SyncLock _Registered
                If Not _Registered.ContainsKey(key) Then _RegisteredOrder.Enqueue(key)
                _Registered(key) = Me
                _RegisteredMaxLength = Math.Max(_RegisteredMaxLength, key.Length)
                While _RegisteredOrder.Count > RegisteredLimit
                    _Registered.Remove(_RegisteredOrder.Dequeue())
                End While
            End SyncLock
            Return key
        End Function

        ''' <summary>
        ''' Splits SQL text made of registered statements, in any order and separated by white
        ''' space, into those statements. Returns Nothing when any part of the text is not a
        ''' registered statement; such text runs as it is.
        ''' </summary>
        Private Shared Function FindCommands(query As String) As IList(Of DbQueryCommand)
            If String.IsNullOrEmpty(query) Then Return Nothing
            Dim commands As New List(Of DbQueryCommand)()
            Dim position = 0
            SyncLock _Registered
                Do
                    While position < query.Length AndAlso Char.IsWhiteSpace(query(position))
                        position += 1
                    End While
                    If position >= query.Length Then Exit Do
                    Dim command As DbQueryCommand = Nothing
                    Dim semicolon = query.IndexOf(";"c, position)
                    While semicolon >= 0 AndAlso semicolon - position < _RegisteredMaxLength
                        If _Registered.TryGetValue(query.Substring(position, semicolon - position + 1), command) Then Exit While
                        semicolon = query.IndexOf(";"c, semicolon + 1)
                    End While
                    If command Is Nothing Then Return Nothing
                    commands.Add(command)
                    position = semicolon + 1
                Loop
            End SyncLock
            Return If(commands.Count = 0, Nothing, commands)
        End Function

#End Region

    End Class

End Namespace
