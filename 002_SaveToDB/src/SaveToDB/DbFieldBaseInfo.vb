Imports System.Globalization
Imports Galtario.Data

Namespace SaveToDB

    ''' <summary>
    ''' What fields (DbFieldInfo) and routine parameters (DbParameterInfo) share: metadata, the
    ''' Excel type, translations, ribbon state, the value list with its history, the value query,
    ''' and the conversions between ribbon text and Excel values.
    ''' </summary>
    Friend MustInherit Class DbFieldBaseInfo

        ''' <summary>
        ''' The most values a parameter's history keeps (0 or less: no limit).
        ''' </summary>
        Friend Shared Property ParameterHistoryLimit As Integer = 10

        ''' <summary>
        ''' The reserved names that DbNamedCells.GetContextValues fills.
        ''' </summary>
        Private Shared ReadOnly ContextParameterNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "workbookname", "workbookpath", "workbook_name", "workbook_path", "transactionid", "transaction_id",
            "transactionstarttime", "transaction_start_time", "windowsusername", "windows_user_name",
            "savetodbversion", "savetodb_version", "sheetname", "sheet_name", "datalanguage", "data_language"}

        Private Shared ReadOnly _DefaultServer As New DbServer(DbServerType.Unknown)

#Region "Metadata"
        ''' <summary>
        ''' The name as stored.
        ''' </summary>
        Friend _Name As String
        Friend Overridable Property Name As String
            Get
                Return _Name
            End Get
            Set(ByVal value As String)
                _Name = value
            End Set
        End Property

        Private _DataType As String
        ''' <summary>
        ''' The SQL type name, e.g. nvarchar, integer, Edm.String, variant.
        ''' </summary>
        Friend Property DataType As String
            Get
                Return _DataType
            End Get
            Set(ByVal value As String)
                _DataType = value
                _DataTypeProperties = Nothing
            End Set
        End Property
        Friend Property MaxLength As String
        Friend Property Precision As String
        Friend Property Scale As String
        Friend Property OrdinalPosition As String
        Friend Property IsNullable As Boolean
        Friend Property IsIdentity As Boolean
        Friend Property IsPrimaryKey As Boolean

        ''' <summary>
        ''' The object the field belongs to.
        ''' </summary>
        Friend Property ConnectionInfo As DbConnectedObjectInfo

        Private _DataTypeProperties As DbDataTypeProperties
        ''' <summary>
        ''' The properties of DataType on the object's server; Nothing without a data type.
        ''' </summary>
        Friend ReadOnly Property DataTypeProperties As DbDataTypeProperties
            Get
                If _DataTypeProperties Is Nothing Then
                    Dim server = If(ConnectionInfo Is Nothing, _DefaultServer, ConnectionInfo.Connection.Provider.Server)
                    _DataTypeProperties = server.DataTypes.GetDataTypeProperties(DataType)
                End If
                Return _DataTypeProperties
            End Get
        End Property

        ''' <summary>
        ''' The type with length, precision and scale, e.g. nvarchar(50).
        ''' </summary>
        Friend ReadOnly Property DisplayDataType As String
            Get
                If DataTypeProperties Is Nothing Then Return DataType
                Return DataTypeProperties.FormatDataType(MaxLength, Precision, Scale)
            End Get
        End Property

        ''' <summary>
        ''' MaxLength as a number: 0 when not given, Integer.MaxValue for -1 (max).
        ''' </summary>
        Friend ReadOnly Property CharacterMaxLength As Integer
            Get
                Dim value As Integer
                If Not Integer.TryParse(MaxLength, NumberStyles.Integer, CultureInfo.InvariantCulture, value) Then Return 0
                Return If(value < 0, Integer.MaxValue, value)
            End Get
        End Property

        Private _ExcelDataType As DbExcelType?
        ''' <summary>
        ''' The Excel type, from DataTypeProperties (Text without them) unless set.
        ''' </summary>
        Friend Property ExcelDataType As DbExcelType
            Get
                If _ExcelDataType.HasValue Then Return _ExcelDataType.Value
                If DataTypeProperties Is Nothing Then Return DbExcelType.Text
                Return DataTypeProperties.ExcelType
            End Get
            Set(ByVal value As DbExcelType)
                _ExcelDataType = value
            End Set
        End Property

        Friend ReadOnly Property IsExcelDateType As Boolean
            Get
                Select Case ExcelDataType
                    Case DbExcelType.Date, DbExcelType.DateTime, DbExcelType.Time
                        Return True
                    Case Else
                        Return False
                End Select
            End Get
        End Property
#End Region

#Region "Translation"
        ''' <summary>
        ''' The stored translation.
        ''' </summary>
        Friend _TranslatedName As String
        ''' <summary>
        ''' Reads as the name while no translation is set.
        ''' </summary>
        Friend Property TranslatedName As String
            Get
                Return If(String.IsNullOrEmpty(_TranslatedName), Name, _TranslatedName)
            End Get
            Set(ByVal value As String)
                _TranslatedName = value
            End Set
        End Property
        Friend Property TranslatedDescription As String
#End Region

#Region "Kind and ribbon"
        Friend ReadOnly Property IsField As Boolean
            Get
                Return TypeOf Me Is DbFieldInfo
            End Get
        End Property

        ''' <summary>
        ''' Fields filter the object; parameters are input unless their mode is OUT.
        ''' </summary>
        Friend Overridable ReadOnly Property IsInputParameter As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' The name (without @) is a reserved context name such as DataLanguage or SheetName.
        ''' </summary>
        Friend ReadOnly Property IsContextParameter As Boolean
            Get
                Return Not String.IsNullOrEmpty(Name) AndAlso ContextParameterNames.Contains(Name.TrimStart("@"c, ":"c))
            End Get
        End Property

        ''' <summary>
        ''' The value list depends on the values of other parameters.
        ''' </summary>
        Friend ReadOnly Property IsValueContextParameter As Boolean
            Get
                Return Not String.IsNullOrEmpty(ValueQueryContext)
            End Get
        End Property

        Friend Property IsOnRibbon As Boolean

        ''' <summary>
        ''' Input values that are not context values and, for fields, of a type usable in WHERE.
        ''' </summary>
        Friend ReadOnly Property CanOnRibbon As Boolean
            Get
                If IsContextParameter OrElse Not IsInputParameter Then Return False
                If Not IsField Then Return True
                Return DataTypeProperties IsNot Nothing AndAlso DataTypeProperties.IsWhereSuitable
            End Get
        End Property

        ''' <summary>
        ''' Fields can be left out of the SELECT list.
        ''' </summary>
        Friend ReadOnly Property CanSelect As Boolean
            Get
                Return IsField
            End Get
        End Property
        Friend Property SkipSelect As Boolean

        ''' <summary>
        ''' Nullable fields offer Null and Not Null.
        ''' </summary>
        Friend ReadOnly Property IsAddNulls As Boolean
            Get
                Return IsField AndAlso IsNullable
            End Get
        End Property
#End Region

#Region "Values"
        Private ReadOnly _Values As New List(Of KeyValuePair(Of String, Object))
        ''' <summary>
        ''' (display name, Excel value) pairs: the value query result, or the history of used
        ''' values (newest first). The loader fills the list in place.
        ''' </summary>
        Friend ReadOnly Property Values As IList(Of KeyValuePair(Of String, Object))
            Get
                Return _Values
            End Get
        End Property

        Friend ReadOnly Property ValueNames As IList(Of String)
            Get
                Return _Values.Select(Function(pair) pair.Key).ToList()
            End Get
        End Property

        ''' <summary>
        ''' The names of the list differ from the values.
        ''' </summary>
        Friend Property HasValueNames As Boolean

        Private _DefaultValue As Object
        ''' <summary>
        ''' The last used value. Setting a value also puts it at the top of the history (lists
        ''' from a value query stay as they are), trimmed to ParameterHistoryLimit.
        ''' </summary>
        Friend Property DefaultValue As Object
            Get
                Return _DefaultValue
            End Get
            Set(ByVal value As Object)
                _DefaultValue = value
                If value Is Nothing OrElse IsFixedValues Then Return
                Dim index = IndexOfValue(value)
                If index >= 0 Then _Values.RemoveAt(index)
                Dim position = If(_Values.Count > 0 AndAlso _Values(0).Key = String.Empty AndAlso _Values(0).Value Is Nothing, 1, 0)
                _Values.Insert(position, New KeyValuePair(Of String, Object)(ExcelValueToRibbonString(value), value))
                If ParameterHistoryLimit > 0 Then
                    While _Values.Count - position > ParameterHistoryLimit
                        _Values.RemoveAt(_Values.Count - 1)
                    End While
                End If
            End Set
        End Property

        Private Function IndexOfValue(ByVal value As Object) As Integer
            For i = 0 To _Values.Count - 1
                If Object.Equals(_Values(i).Value, value) Then Return i
            Next
            Return -1
        End Function

        Friend Sub ClearValues()
            _Values.Clear()
            HasValueNames = False
        End Sub

        Friend Sub SetValues(ByVal values As IList(Of KeyValuePair(Of String, Object)))
            _Values.Clear()
            _Values.AddRange(values)
        End Sub

        Friend Sub RemoveValue(ByVal value As Object)
            Dim index = IndexOfValue(value)
            If index >= 0 Then _Values.RemoveAt(index)
            If Object.Equals(_DefaultValue, value) Then _DefaultValue = Nothing
        End Sub

        ''' <summary>
        ''' Nothing, or a value of ExcelDataType (text is read as ribbon text).
        ''' </summary>
        Friend Function CheckValue(ByVal value As Object) As Boolean
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return True
            Dim excelType = ExcelDataType
            If TypeOf value Is String Then
                Try
                    DbDataTypes.RibbonValueToExcelValue(CStr(value), excelType)
                    Return True
                Catch e As InvalidCastException
                    Return False
                End Try
            End If
            Select Case excelType
                Case DbExcelType.Integer, DbExcelType.DecimalNumber, DbExcelType.Double, DbExcelType.Currency
                    Return IsNumeric(value)
                Case DbExcelType.Boolean
                    Return TypeOf value Is Boolean OrElse IsNumeric(value)
                Case DbExcelType.Date, DbExcelType.DateTime, DbExcelType.Time
                    Return TypeOf value Is DateTime OrElse TypeOf value Is TimeSpan OrElse TypeOf value Is Double
                Case DbExcelType.Guid
                    Return TypeOf value Is Guid
                Case Else
                    Return True
            End Select
        End Function

        ''' <summary>
        ''' Raises InvalidCastException when the text is not of ExcelDataType.
        ''' </summary>
        Friend Function RibbonStringToExcelValue(ByVal value As String) As Object
            Return DbDataTypes.RibbonValueToExcelValue(value, ExcelDataType)
        End Function

        ''' <summary>
        ''' The list name of the value when the list has names, else its ribbon text.
        ''' </summary>
        Friend Function ExcelValueToRibbonString(ByVal value As Object) As String
            If HasValueNames Then
                Dim index = IndexOfValue(value)
                If index >= 0 Then Return _Values(index).Key
            End If
            Return DbDataTypes.ExcelValueToRibbonValue(value)
        End Function
#End Region

#Region "Value query"
        Friend ReadOnly Property ValueQueryType As New DbObjectType
        Friend Property ValueQuerySchema As String
        Friend Property ValueQueryName As String
        Friend Property ValueQueryCode As String
        ''' <summary>
        ''' The values of other parameters the value list was loaded with.
        ''' </summary>
        Friend Property ValueQueryContext As String
        ''' <summary>
        ''' The context of the values saved in the workbook.
        ''' </summary>
        Friend Property SavedValueQueryContext As String
        ''' <summary>
        ''' A validation or selection list handler of the column.
        ''' </summary>
        Friend Property ValidationListHandler As DbHandlerInfo

        ''' <summary>
        ''' The value list comes from a value query or a list handler.
        ''' </summary>
        Friend ReadOnly Property HasValueQuery As Boolean
            Get
                Return Not String.IsNullOrEmpty(ValueQueryName) OrElse Not String.IsNullOrEmpty(ValueQueryCode) OrElse
                    ValidationListHandler IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' Only values of the list are allowed and no history is kept.
        ''' </summary>
        Friend ReadOnly Property IsFixedValues As Boolean
            Get
                Return HasValueQuery
            End Get
        End Property

        Private _ValueQueryConnectedObject As DbConnectedObjectInfo
        ''' <summary>
        ''' The object that loads the value list: the list handler's object, or one made from the
        ''' value query on the field's connection. Nothing without either.
        ''' </summary>
        Friend ReadOnly Property ValueQueryConnectedObject As DbConnectedObjectInfo
            Get
                If ValidationListHandler IsNot Nothing Then Return ValidationListHandler.HandlerConnectedObject
                If _ValueQueryConnectedObject Is Nothing AndAlso ConnectionInfo IsNot Nothing AndAlso
                    (Not String.IsNullOrEmpty(ValueQueryName) OrElse Not String.IsNullOrEmpty(ValueQueryCode)) Then
                    Dim connectedObject As New DbConnectedObjectInfo(ConnectionInfo.DbWorkbook)
                    connectedObject.Connection.ExcelConnectionString = ConnectionInfo.Connection.ExcelConnectionString
                    connectedObject.ObjectType.TypeName = ValueQueryType.TypeName
                    connectedObject.ObjectSchema = ValueQuerySchema
                    connectedObject.ObjectName = ValueQueryName
                    connectedObject.ObjectCode = ValueQueryCode
                    connectedObject.QueryList = ConnectionInfo.QueryList
                    connectedObject.QueryLocked = True
                    connectedObject.NotUseRowNumbers = True
                    connectedObject.AutoLoad = True
                    _ValueQueryConnectedObject = connectedObject
                End If
                Return _ValueQueryConnectedObject
            End Get
        End Property
#End Region

        ''' <summary>
        ''' Copies the metadata, translations, ribbon state, values and value query; the
        ''' connection and list handler are not copied.
        ''' </summary>
        Protected Sub CopyBaseFrom(ByVal source As DbFieldBaseInfo)
            With source
                _Name = ._Name
                DataType = .DataType
                MaxLength = .MaxLength
                Precision = .Precision
                Scale = .Scale
                OrdinalPosition = .OrdinalPosition
                IsNullable = .IsNullable
                IsIdentity = .IsIdentity
                IsPrimaryKey = .IsPrimaryKey
                _ExcelDataType = ._ExcelDataType
                _TranslatedName = ._TranslatedName
                TranslatedDescription = .TranslatedDescription
                IsOnRibbon = .IsOnRibbon
                SkipSelect = .SkipSelect
                HasValueNames = .HasValueNames
                _DefaultValue = ._DefaultValue
                SetValues(.Values)
                ValueQueryType.TypeName = .ValueQueryType.TypeName
                ValueQuerySchema = .ValueQuerySchema
                ValueQueryName = .ValueQueryName
                ValueQueryCode = .ValueQueryCode
                ValueQueryContext = .ValueQueryContext
                SavedValueQueryContext = .SavedValueQueryContext
            End With
        End Sub

    End Class

End Namespace
