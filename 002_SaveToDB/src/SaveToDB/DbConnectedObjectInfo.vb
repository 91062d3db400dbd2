' Describes one database-connected object of a workbook, such as a table, view, routine, SQL code,
' HTTP or OData query, text file or command, together with its connection, and turns it into the
' command text to run. Fields, parameters and handlers load lazily on first read when AutoLoad is
' set, through shared storage delegates and DbSaver, with Loaded flags recording what has been
' read. Command values (input values keyed by case-insensitive name) and the cached command text
' are kept in step: changing a value resets the text, which BuildCommandText rebuilds on next
' read, while assigning text marks the values stale so ExtractCommandValues re-parses them from
' it. Save keys built from the connection and object identify stored data, and GetInsertObject,
' GetUpdateObject, GetDeleteObject and GetMergeObject create sibling objects used to save changes.
' Handler flags are derived once per load by CalculateHandlers and read through the HasHandlersOf
' properties.
Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel
Imports Galtario.Core
Imports Galtario.Data
Imports Galtario.WebAuth

Namespace SaveToDB

    ' table information
    Friend Class DbConnectedObjectInfo

        Inherits DbObjectInfo

        ''' <summary>
        ''' Runs once for the type; the switch's Enabled state is read from the application
        ''' configuration under the name DebugDbConnectedObjectInfo, so tracing can be turned on
        ''' without rebuilding.
        ''' </summary>
        Shared Sub New()
            DebugEvents = New System.Diagnostics.BooleanSwitch("DebugDbConnectedObjectInfo", "Debug DbConnectionInfo")
        End Sub

        Friend Shared Property DebugEvents As BooleanSwitch
        ''' <summary>
        ''' Reading QueryObject here asks the connection's server to format the schema and name, so
        ''' this needs Connection and its Provider to be set.
        ''' </summary>
        Friend Function DebugName() As String
            Return String.Format(CultureInfo.InvariantCulture, "DbConnectedObjectInfo({0}, {1})", _Workbook.Name, QueryObject)
        End Function

        ''' <summary>
        ''' Saves related workbook object.
        ''' </summary>
        ''' <param name="dbWorkbook">Related DbWorkbook object.</param>
        Friend Sub New(ByVal dbWorkbook As DbWorkbook)

            ' The name dictionary ignores case, so "Id" and "ID" address the same command value;
            ' the connection is created from the workbook's folder path.
            _DbWorkbook = dbWorkbook
            _Workbook = dbWorkbook.Workbook
            _CommandValues = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            Connection = New DbObjectConnection(_Workbook.Path)

        End Sub

        ''' <summary>
        ''' The Excel workbook this object belongs to, fixed at construction.
        ''' </summary>
        Public ReadOnly Property Workbook As Excel.Workbook
            Get
                Return _Workbook
            End Get
        End Property
        Protected _Workbook As Excel.Workbook

        ''' <summary>
        ''' The DbWorkbook wrapper passed to the constructor; GetSaveChangeObject and GetMergeObject
        ''' pass it on to the objects they create.
        ''' </summary>
        Public ReadOnly Property DbWorkbook As DbWorkbook
            Get
                Return _DbWorkbook
            End Get
        End Property
        Protected _DbWorkbook As DbWorkbook

        ''' <summary>
        ''' Gets or sets the query object built from the object schema and name.
        ''' </summary>
        Public Overloads Property QueryObject As String
            Get
                ' Not stored: each read asks the server to format ObjectSchema and ObjectName, so
                ' what comes back is the server's rendering of those parts rather than the exact
                ' string that was set.
                Return Connection.Provider.Server.GetQueryObject(ObjectSchema, ObjectName)
            End Get
            Set(ByVal value As String)
                ' Goes through the base class, which owns ObjectSchema and ObjectName; the getter
                ' above reads them back.
                MyBase.SetQueryObject(value)
            End Set
        End Property

        Public Property QueryList As String
            Get
                Return _QueryList
            End Get
            Set(ByVal value As String)
                _QueryList = value
            End Set
        End Property
        ''' <summary>
        ''' Starts as "(Default)"; CopyFromConnectedObject copies it together with QueryLocked.
        ''' </summary>
        Private _QueryList As String = "(Default)"
        Public Property QueryLocked As Boolean
            Get
                Return _QueryLocked
            End Get
            Set(ByVal value As Boolean)
                _QueryLocked = value
            End Set
        End Property
        Private _QueryLocked As Boolean = False

        ''' <summary>
        ''' Shortcut to Workbook.Application object.
        ''' </summary>
        Friend ReadOnly Property Application As Excel.Application
            Get
                Return _Workbook.Application
            End Get
        End Property

        ''' <summary>
        ''' Chooses how the object is shown in Excel; TableType keeps IsPivotTable in step with it.
        ''' </summary>
        Friend Enum ExcelTableType
            Table
            PivotTable
        End Enum

        Friend Property TableType As ExcelTableType
            Get
                Return _TableType
            End Get
            Set(ByVal value As ExcelTableType)
                _TableType = value
                ' The cached flag is recomputed on every set; with the defaults Table and False
                ' the two agree before any set.
                _IsPivotTable = (TableType = ExcelTableType.PivotTable)
            End Set
        End Property
        Private _TableType As ExcelTableType = ExcelTableType.Table
        Friend ReadOnly Property IsPivotTable As Boolean
            Get
                Return _IsPivotTable
            End Get
        End Property
        Private _IsPivotTable As Boolean
        Friend Property NotUseQueryTable As Boolean
            Get
                ' True whenever it was set explicitly or either the provider or the object type
                ' lacks query-table support, so setting False does not guarantee reading False.
                Return _NotUseQueryTable OrElse Not Connection.Provider.IsQueryTableSupported OrElse Not ObjectType.IsQueryTableSupported
            End Get
            Set(ByVal value As Boolean)
                _NotUseQueryTable = value
            End Set
        End Property
        Private _NotUseQueryTable As Boolean
        ''' <summary>
        ''' Only copied across in CopyFromConnectedObject here.
        ''' </summary>
        Friend Property NotUseRowNumbers As Boolean = False

        Friend Property Connection As DbObjectConnection
            Get
                Return _Connection
            End Get
            Set(ByVal value As DbObjectConnection)
                _Connection = value
            End Set
        End Property
        Private _Connection As DbObjectConnection
        ''' <summary>
        ''' Get the object authentication data or set the connection
        ''' authentication data (usually user name and password).
        ''' </summary>
        Public Property AuthData As String
            Get
                ' Non-web objects keep credentials on the connection; web objects that are not
                ' OData are keyed by CommandText, so reading this can build the command text;
                ' OData objects are keyed by the service URL.
                If Not ObjectType.IsWeb Then
                    Return Connection.AuthData
                ElseIf Not Connection.Provider.Server.IsOData Then
                    Return WebAuthClient.GetServiceAuthData(CommandText)
                Else
                    ' A stored service entry wins: when one exists it is copied into the
                    ' connection before the connection's value is returned.
                    Dim serviceAuthData = WebAuthClient.GetServiceAuthData(Connection.ServiceUrl)
                    If Not String.IsNullOrEmpty(serviceAuthData) Then
                        Connection.AuthData = serviceAuthData
                    End If

                    Return Connection.AuthData
                End If

            End Get
            Set(ByVal value As String)

                ' Mirrors the getter's three cases; the False passed to SetServiceAuthData is the
                ' same in both web branches, and only the OData branch also writes to the
                ' connection.
                If Not ObjectType.IsWeb Then
                    Connection.AuthData = value
                ElseIf Not Connection.Provider.Server.IsOData Then
                    WebAuthClient.SetServiceAuthData(CommandText, value, False)
                Else
                    WebAuthClient.SetServiceAuthData(Connection.ServiceUrl, value, False)
                    Connection.AuthData = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Copied between objects unless cross-copying; while True, MetaDataRequired is False.
        ''' </summary>
        Friend Property HasLoadedMetaData As Boolean = False
        Friend ReadOnly Property MetaDataRequired As Boolean
            Get
                ' Checks run in order: already loaded, no query object or not a database object
                ' gives False; a table or view with no fields gives True even when the add-in is
                ' enabled; otherwise an enabled add-in gives False. Example: a table with zero
                ' fields and the add-in on returns True.
                If _HasLoadedMetaData Then Return False
                If String.IsNullOrEmpty(QueryObject) Then Return False
                If Not ObjectType.IsDbObject Then Return False
                If Fields.Count = 0 AndAlso ObjectType.IsDbTableOrView Then Return True
                If AddInGlobal.AddInEnabled(Workbook) Then Return False
                Return True
            End Get
        End Property
        ''' <summary>
        ''' Gates the lazy loading in Fields, Parameters and Handlers; objects built by
        ''' GetSaveChangeObject and GetMergeObject set it to True.
        ''' </summary>
        Friend Property AutoLoad As Boolean = False
        Friend Property AutoSaveValues As Boolean = True
        Friend Sub SaveValues()
            ' Hands this object to DbValues.Save, which persists the values it holds.
            DbValues.Save(Me)
        End Sub
        Friend Property ProcedureFieldsFixed As Boolean = False
        ''' <summary>
        ''' Empties loaded metadata and clears the Loaded flags, so the next read of Fields,
        ''' Parameters or Handlers reloads them when AutoLoad is set; command values and command
        ''' text are left alone.
        ''' </summary>
        Friend Sub ClearObjectData()
            _Fields.Clear()
            _FieldByNames.Clear()
            _Parameters.Clear()
            _Handlers.Clear()
            FieldsLoaded = False
            ParametersLoaded = False
            HandlersLoaded = False
            ProcedureFieldsFixed = False
        End Sub

        Friend Sub CopyFromConnectedObject(ByVal connectionInfo As DbConnectedObjectInfo,
            ByVal isCrossCopy As Boolean)

            ' Copies settings from another object of the same kind; connection settings and base
            ' object info come first because assigning CommandText below may change ObjectType and
            ' QueryObject from the text.
            With connectionInfo

                QueryList = .QueryList
                QueryLocked = .QueryLocked

                Connection.AllowChangeSqlOleDbToNet = .Connection.AllowChangeSqlOleDbToNet
                Connection.AuthData = .Connection.AuthData
                Connection.ExcelConnectionString = .Connection.ExcelConnectionString

                ' The base copy supplies schema, name, code and type before the command text is
                ' applied.
                CopyFromObjectInfo(connectionInfo)

                CommandText = .CommandText ' And serialized values
                ObjectType.TypeName = .ObjectType.TypeName ' again, but without resetting command text
                ' Merge target and procedure types are copied by type name, since the DbObjectType
                ' instances themselves are read-only properties of each object.
                NotUseRowNumbers = .NotUseRowNumbers
                MergeConnectionString = .MergeConnectionString
                MergeObjectTypeName = .MergeObjectTypeName
                MergeObjectSchema = .MergeObjectSchema
                MergeObjectName = .MergeObjectName
                InsertProcedureType.TypeName = .InsertProcedureType.TypeName
                UpdateProcedureType.TypeName = .UpdateProcedureType.TypeName
                DeleteProcedureType.TypeName = .DeleteProcedureType.TypeName

                ' A cross copy discards loaded metadata so it reloads for this object's own
                ' connection; a normal copy duplicates each field, parameter and handler and
                ' rebinds it to Me, so edits never reach the source object's items.
                If isCrossCopy Then
                    ClearObjectData()
                Else

                    ' Copying the flag keeps MetaDataRequired False when the source had already
                    ' loaded its metadata.
                    HasLoadedMetaData = .HasLoadedMetaData

                    _Fields.Clear()
                    _FieldByNames.Clear()
                    For Index = 0 To ._Fields.Count - 1
                        Dim field As New DbFieldInfo
                        field.CopyFrom(._Fields(Index))
                        field.ConnectionInfo = Me
                        _Fields.Add(field)
                    Next

                    _Parameters.Clear()
                    For Index = 0 To ._Parameters.Count - 1
                        Dim parameter As New DbParameterInfo
                        parameter.CopyFrom(._Parameters(Index))
                        parameter.ConnectionInfo = Me
                        _Parameters.Add(parameter)
                    Next

                    _Handlers.Clear()
                    For Index = 0 To ._Handlers.Count - 1
                        Dim handler As New DbHandlerInfo
                        handler.CopyFrom(._Handlers(Index))
                        handler.ConnectionInfo = Me
                        _Handlers.Add(handler)
                    Next

                    ' The Loaded flags are copied after the lists so that reading Fields,
                    ' Parameters or Handlers afterwards returns the copies instead of reloading
                    ' over them.
                    FieldsLoaded = .FieldsLoaded
                    ProcedureFieldsFixed = .ProcedureFieldsFixed
                    ParametersLoaded = .ParametersLoaded
                    HandlersLoaded = .HandlersLoaded
                    HasContextValueQueries = .HasContextValueQueries

                    ' Validation list handlers must be relinked because the field copies carry
                    ' references taken from the source's handlers.
                    SetValidationListHandlers()
                End If

            End With

            ' Recomputes each field's SkipSelect from the copied command text; reading CommandText
            ' may build it if the copy left it empty.
            If ObjectType.IsDbTableOrView Then
                ExtractSelectFields()
            End If

        End Sub

        ''' <summary>
        ''' Get the unique key for all data saved in the database
        ''' for the same connection.
        ''' </summary>
        Friend ReadOnly Property DatabaseObjectKey As String
            Get
                ' Prefixes the object key with the connection's server and database key, so the
                ' same object name on two databases gives different keys. Example: server key K
                ' and object key "dbo.Orders" give "K.dbo.Orders".
                Return Connection.ServerDatabaseKey + "." + ObjectSaveKey
            End Get
        End Property

        ''' <summary>
        ''' Gets the unique key for the object data related to the connection.
        ''' </summary>
        Public Overridable ReadOnly Property ObjectSaveKey As String
            Get
                ' Overridable so a derived class can key its saved data differently; the default
                ' delegates to the shared GetObjectSaveKey.
                Return GetObjectSaveKey(Me, Connection)
            End Get
        End Property
        ''' <summary>
        ''' Keys start with "." when there is no schema part. Examples: schema "dbo", name "Orders"
        ''' gives "dbo.Orders"; no schema gives ".Orders"; neither gives "."; a server without
        ''' schema support gives ".Orders"; schema "db.dbo" gives "\"db.dbo\".Orders", quoted so its
        ''' dot is not read as the separator.
        ''' </summary>
        Public Shared Function GetObjectSaveKey(ByVal objectInfo As DbObjectInfo,
            ByVal connection As DbObjectConnection) As String

            If connection.Provider.Server.IsOData AndAlso objectInfo.ObjectType.IsHttp Then

                ' OData HTTP objects are keyed by their URL code and text servers by file name,
                ' both shortened by the helpers below.
                Return "." & GetHttpSaveKey(objectInfo.ObjectCode)

            ElseIf connection.Provider.Server.IsText Then

                Return "." & GetTextSaveKey(connection.FileName)

            ElseIf String.IsNullOrEmpty(objectInfo.ObjectSchema) AndAlso String.IsNullOrEmpty(objectInfo.ObjectName) Then

                Return "."

            ElseIf String.IsNullOrEmpty(objectInfo.ObjectSchema) Then

                Return "." & objectInfo.ObjectName

            ElseIf Not connection.Provider.Server.IsSchemaSupported Then

                Return "." & objectInfo.ObjectName

            ElseIf Not objectInfo.ObjectSchema.Contains(".") Then

                Return objectInfo.ObjectSchema & "." & objectInfo.ObjectName

            Else

                Return """" & objectInfo.ObjectSchema & """." & objectInfo.ObjectName

            End If

        End Function

        ''' <summary>
        ''' Base64 of the MD5 digest of the UTF-8 bytes; the 16-byte digest always encodes to 24
        ''' characters, which keeps shortened keys distinct for different long inputs.
        ''' </summary>
        Friend Shared Function GetStringHash(ByVal value As String) As String

            Using hashAlgorithm As MD5 = MD5.Create()
                Return Convert.ToBase64String(hashAlgorithm.ComputeHash(Encoding.UTF8.GetBytes(value)))
            End Using

        End Function

        ''' <summary>
        ''' Gets the caption of the query object.
        ''' </summary>
        Public Overridable ReadOnly Property DisplayQueryObject As String
            Get
                ' Complex selects show a localized label instead of an object name; servers
                ' without schemas show the bare name.
                If ObjectType.IsDbComplexSelect Then
                    Return LocalizationManager.GetString("Complex Select") ' for AddIn
                ElseIf Not Connection.Provider.Server.IsSchemaSupported Then
                    Return ObjectName
                Else
                    Return QueryObject
                End If
            End Get
        End Property
        ''' <summary>
        ''' Returns Nothing for an empty URL, so the caller's "." &amp; Nothing gives ".". When
        ''' HttpParser finds a named object in the URL that name is the key.
        ''' </summary>
        Private Shared Function GetHttpSaveKey(ByVal url As String) As String

            If String.IsNullOrEmpty(url) Then
                Return Nothing
            End If

            Dim yqlObject = HttpParser.GetYqlObject(url)
            If Not String.IsNullOrEmpty(yqlObject) Then
                Return yqlObject
            Else

                Dim saveKey = url

                ' Remove query
                If saveKey.IndexOf("?"c) > 0 Then
                    saveKey = saveKey.Substring(0, saveKey.IndexOf("?"c))
                End If

                ' calculate the top 100 characters
                If saveKey.Length > 100 Then
                    saveKey = saveKey.Substring(0, 100) & " " & GetStringHash(saveKey)
                End If

                ' Checked on the original URL, so the ";Dates" marker still applies when the query
                ' part holding it was cut off above.
                If url.IndexOf(";RootPath=Dates", StringComparison.OrdinalIgnoreCase) > 0 Then
                    saveKey &= ";Dates"
                End If

                Return saveKey
            End If

        End Function

        ''' <summary>
        ''' Reduces a text source to its bare file name. Example: "C:\data\sales.csv;CodePage=1252"
        ''' becomes "sales.csv"; an empty input is returned unchanged.
        ''' </summary>
        Private Shared Function GetTextSaveKey(ByVal fileName As String) As String

            If String.IsNullOrEmpty(fileName) Then
                Return fileName
            End If

            Try

                ' Remove CodePage
                If fileName.IndexOf(";"c) > 0 Then
                    fileName = fileName.Substring(0, fileName.IndexOf(";"c))
                End If
                fileName = Path.GetFileName(fileName)

                ' calculate the top 100 characters
                If fileName.Length > 100 Then
                    fileName = fileName.Substring(0, 100) & " " & GetStringHash(fileName)
                End If

                Return fileName

            Catch e As ArgumentException
                ' When Path.GetFileName rejects the string, the value as trimmed so far is used as
                ' the key.
                Return fileName
            End Try


        End Function

        ''' <summary>
        ''' Type descriptors for the save procedures, kept apart from ObjectType;
        ''' GetSaveChangeObject uses them to decide whether a procedure name is code or an object
        ''' name.
        ''' </summary>
        Public ReadOnly Property InsertProcedureType As New DbObjectType
        Public ReadOnly Property UpdateProcedureType As New DbObjectType
        Public ReadOnly Property DeleteProcedureType As New DbObjectType

        ''' <summary>
        ''' When set, BuildCommandText limits an HTTP query's Pages value to at most 2.
        ''' </summary>
        Friend Shared isXE As Boolean = False
        Friend Shared isPE As Boolean = False

        ''' <summary>
        ''' With no insert procedure this is False; an insert procedure alone, or any insert
        ''' procedure on an HTTP or text object, means changes are saved by merging. Example: insert
        ''' and update procedures on a database table give False.
        ''' </summary>
        Public ReadOnly Property IsSavedByMerge As Boolean
            Get
                If String.IsNullOrEmpty(InsertProcedure) Then Return False
                If String.IsNullOrEmpty(UpdateProcedure) AndAlso String.IsNullOrEmpty(DeleteProcedure) Then Return True
                If ObjectType.IsHttp Then Return True
                Return ObjectType.IsText
            End Get
        End Property
        ''' <summary>
        ''' Each of these three returns Nothing when its procedure name is empty.
        ''' </summary>
        Friend Function GetInsertObject() As DbConnectedObjectInfo

            Return GetSaveChangeObject(InsertProcedure, InsertProcedureType)

        End Function

        Friend Function GetUpdateObject() As DbConnectedObjectInfo

            Return GetSaveChangeObject(UpdateProcedure, UpdateProcedureType)

        End Function

        Friend Function GetDeleteObject() As DbConnectedObjectInfo

            Return GetSaveChangeObject(DeleteProcedure, DeleteProcedureType)

        End Function

        ''' <summary>
        ''' Builds a separate object on the same workbook and connection string; code-type
        ''' procedures take the name as ObjectCode, others set it through QueryObject so schema and
        ''' name are split out. AutoLoad makes its fields and parameters load from storage on first
        ''' read.
        ''' </summary>
        Private Function GetSaveChangeObject(ByVal queryObject As String,
            ByVal objectType As DbObjectType) As DbConnectedObjectInfo

            If String.IsNullOrEmpty(queryObject) Then Return Nothing

            Dim ci As New DbConnectedObjectInfo(DbWorkbook)
            With ci

                .Connection.ExcelConnectionString = Connection.ExcelConnectionString
                .ObjectType.TypeName = objectType.TypeName
                If .ObjectType.IsDbCode Then
                    .ObjectCode = queryObject
                Else
                    .QueryObject = queryObject
                End If
                .AutoLoad = True

            End With

            Return ci

        End Function

        Friend Property MergeConnectionString As String
        Friend Property MergeObjectSchema As String
        Friend Property MergeObjectName As String
        Friend Property MergeObjectTypeName As String
        Friend Property SaveAsFileName As String

        ''' <summary>
        ''' Tried in order: a table without an insert procedure merges into itself; an insert
        ''' procedure gives its insert object; otherwise a separately configured merge target, or
        ''' Nothing when its connection string or name is missing.
        ''' </summary>
        Friend Function GetMergeObject() As DbConnectedObjectInfo

            If String.IsNullOrEmpty(InsertProcedure) AndAlso
                ObjectType.IsDbTable Then
                Return Me
            End If
            If Not String.IsNullOrEmpty(InsertProcedure) Then
                Return GetInsertObject()
            End If

            If String.IsNullOrEmpty(MergeConnectionString) OrElse
                String.IsNullOrEmpty(MergeObjectName) Then
                Return Nothing
            End If

            ' The merge target sets schema and name directly instead of through QueryObject, and
            ' loads its metadata lazily like the save objects.
            Dim mergeObject As New DbConnectedObjectInfo(DbWorkbook)
            With mergeObject
                .Connection.ExcelConnectionString = MergeConnectionString
                .ObjectType.TypeName = MergeObjectTypeName
                .ObjectSchema = MergeObjectSchema
                .ObjectName = MergeObjectName
                .AutoLoad = True
            End With

            Return mergeObject

        End Function

        ''' <summary>
        ''' Fills only values that are missing or Nothing, leaving user-set values untouched; each
        ''' assignment goes through the default property, so any new value also resets the command
        ''' text.
        ''' </summary>
        Friend Sub LoadLastParameters()

            If ObjectType.IsParametersSupported Then

                For Each parameter In Parameters
                    Dim commandValue As Object = Nothing
                    If _CommandValues.TryGetValue(parameter.Name, commandValue) AndAlso
                        commandValue IsNot Nothing Then
                        Continue For
                    End If

                    ' For parameters the stored default wins, then the first listed value if it is
                    ' not Nothing; parameters with neither stay empty.
                    commandValue = parameter.DefaultValue
                    If commandValue IsNot Nothing Then
                        Me(parameter.Name) = commandValue
                    ElseIf parameter.Values.Count > 0 Then
                        If parameter.Values(0).Value IsNot Nothing Then
                            Me(parameter.Name) = parameter.Values(0).Value
                        End If
                    End If
                Next

            Else

                ' Objects without parameter support fill field filters instead, but only for
                ' fields that have a value list and a default.
                For Each field In Me.Fields
                    Dim commandValue As Object = Nothing
                    If _CommandValues.TryGetValue(field.Name, commandValue) AndAlso
                        commandValue IsNot Nothing Then
                        Continue For
                    End If

                    If Not field.HasValues Then Continue For

                    commandValue = field.DefaultValue()
                    If commandValue IsNot Nothing Then
                        Me(field.Name) = commandValue
                    End If
                Next

            End If

        End Sub

        ''' <summary>
        ''' Returns True without a dialog when there is nothing to edit, and False only when the
        ''' dialog closes with anything but OK.
        ''' </summary>
        Friend Function EditParameters(ByVal disableEsc As Boolean) As Boolean

            If Parameters.Count = 0 AndAlso
                Fields.Count = 0 Then
                Return True
            End If

            ' no sense to add parameters for odata-feed
            If ObjectType.IsODataEntitySet Then
                Return True
            End If

            Dim paramCount As Integer
            For Each field As DbFieldBaseInfo In CommandFields
                ' Context parameters that are not fields are not counted. Example: two input
                ' parameters, one of them context-only, give a count of 1, so the dialog is shown.
                If Not field.IsField AndAlso field.IsContextParameter Then Continue For

                If field.IsInputParameter Then
                    paramCount += 1
                End If
            Next

            If paramCount = 0 Then Return True

            Using FormParameters As New Forms.FormParameters
                With FormParameters
                    .BaseConnectionInfo = Me
                    .DisableEsc = disableEsc
                    If .ShowDialog <> DialogResult.OK Then Return False
                End With
            End Using

            Return True

        End Function

#Region "Command Text"

        ''' <summary>
        ''' Update related database objects.
        ''' </summary>
        Protected Overrides Sub QueryObjectChanged()

            ' Values are snapshotted before ClearObjectData because the new object's parameters
            ' differ; SetCommandValues then keeps only names that are still input fields, so
            ' values for parameters that no longer exist are dropped.
            Dim saveValues = New Dictionary(Of String, Object)(CommandValues, StringComparer.OrdinalIgnoreCase)
            ClearObjectData()

            ' The text is reset before parameters are re-extracted so the values can be reapplied
            ' to the new parameter list and the text rebuilt from them on next read.
            ResetCommandText()
            ExtractParameters()
            SetCommandValues(saveValues)

        End Sub

        ''' <summary>
        ''' Extract parameters from ObjectCode.
        ''' </summary>
        ''' <param name="parameterNames">Parameter names.</param>
        ''' <param name="defaultValues">Default values.</param>
        Friend Sub ExtractParametersAndDefaultValues(ByVal parameterNames As IList(Of String),
            ByVal defaultValues As IDictionary(Of String, String))

            ' Fills the caller's collections from ObjectCode; object types other than code, custom
            ' code, HTTP and text leave them unchanged.
            If ObjectType.IsDbCode OrElse ObjectType.IsDbCustomCode Then
                DbSqlParser.ExtractParameters(ObjectCode, Connection.Provider.Server.SqlParameterPattern,
                    parameterNames, defaultValues)
            ElseIf ObjectType.IsHttp Then
                HttpParser.ExtractParameters(ObjectCode, parameterNames, defaultValues)
            ElseIf ObjectType.IsText Then
                TextParser.ExtractParameters(ObjectCode, parameterNames, defaultValues)
            End If

        End Sub

        ''' <summary>
        ''' Extract parameters from ObjectCode.
        ''' </summary>
        Private Sub ExtractParameters()

            ' Rebuilds the parameter list from placeholders in ObjectCode; HTTP and OData
            ' parameters are typed "Edm.String", all others "variant".
            If String.IsNullOrEmpty(ObjectCode) Then Return

            Dim parameterNames As New List(Of String)
            Dim defaultValues As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Dim dataType As String = "variant"

            If ObjectType.IsDbCode OrElse ObjectType.IsDbCustomCode Then
                DbSqlParser.ExtractParameters(ObjectCode, Connection.Provider.Server.SqlParameterPattern,
                    parameterNames, defaultValues)
            ElseIf ObjectType.IsHttp Then
                dataType = "Edm.String"
                HttpParser.ExtractParameters(ObjectCode, parameterNames, defaultValues)
            ElseIf ObjectType.IsOData Then
                If String.IsNullOrEmpty(ObjectCode) Then Return
                dataType = "Edm.String"
                HttpParser.ExtractParameters(ObjectCode, parameterNames, defaultValues)
            ElseIf ObjectType.IsText Then
                TextParser.ExtractParameters(ObjectCode, parameterNames, defaultValues)
            ElseIf ObjectType.IsRunCmd Then
                TextParser.ExtractParameters(ObjectCode, parameterNames, defaultValues)
            ElseIf ObjectType.IsRunMacro Then
                TextParser.ExtractParameters(ObjectCode, parameterNames, defaultValues)
            Else
                ' Object types without a template keep their current parameter list.
                Return
            End If

            ' Existing parameters are reused by name, case-insensitively, so settings such as a
            ' parameter's default and value list survive a re-parse.
            Dim oldParameters As New Dictionary(Of String, DbParameterInfo)(StringComparer.OrdinalIgnoreCase)
            For Each parameter In Parameters
                oldParameters(parameter.Name) = parameter
            Next

            _Parameters.Clear()

            For Each parameterName In parameterNames
                Dim parameter As DbParameterInfo = Nothing
                If Not oldParameters.TryGetValue(parameterName, parameter) Then
                    parameter = New DbParameterInfo
                End If
                With parameter
                    .ConnectionInfo = Me
                    ' Positions are zero-based here, the first parameter getting "0", and follow
                    ' the order the parser returned.
                    .OrdinalPosition = _Parameters.Count.ToString("G", CultureInfo.InvariantCulture)
                    .DataType = dataType
                    .Name = parameterName

                    Dim defaultValue As String = Nothing
                    ' A parsed default is applied only when the parameter has none and the parsed
                    ' text is not empty, so a reused parameter keeps its own default.
                    If .DefaultValue Is Nothing AndAlso
                        defaultValues.TryGetValue(parameterName, defaultValue) AndAlso
                        Not String.IsNullOrEmpty(defaultValue) Then
                        .DefaultValue = defaultValue
                    End If
                End With

                _Parameters.Add(parameter)
            Next

            ' Marking parameters loaded stops the Parameters getter from loading storage over the
            ' list just parsed.
            ParametersLoaded = True

        End Sub

        ''' <summary>
        ''' Parameters for server objects, Fields for text-based objects.
        ''' </summary>
        Friend ReadOnly Property CommandFields As IEnumerable(Of DbFieldBaseInfo)
            Get
                ' Parameter-capable objects use their parameters as inputs; others, such as tables
                ' and web queries, filter on fields.
                If ObjectType.IsParametersSupported Then
                    Return Parameters
                Else
                    Return Fields
                End If
            End Get
        End Property

        ''' <summary>
        ''' Check Ribbon value and its real data type.
        ''' </summary>
        ''' <param name="name">The parameter name or field oridinal position.</param>
        ''' <param name="ribbonValue">Ribbon value to check.</param>
        Friend Function CheckCommandRibbonValue(ByVal name As String,
            ByVal ribbonValue As String) As Boolean

            ' False for an unknown name or a value that cannot be converted; fields that allow
            ' nulls also accept the ribbon words "Null" and "Not Null" without conversion.
            Dim parameter As DbFieldBaseInfo = FindCommandField(name)
            If parameter Is Nothing Then Return False

            If parameter.IsAddNulls AndAlso (ribbonValue = "Null" OrElse ribbonValue = "Not Null") Then Return True

            Try

                Dim excelValue = parameter.RibbonStringToExcelValue(ribbonValue)
                Return parameter.CheckValue(excelValue)

            Catch e As InvalidCastException
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Gets field data type.
        ''' </summary>
        ''' <param name="name">The parameter name or field oridinal position.</param>
        ''' <returns>The field data type.</returns>
        Friend Function GetCommandValueDataType(ByVal name As String) As String

            ' Nothing when no parameter or field of that name exists.
            Dim parameter As DbFieldBaseInfo = FindCommandField(name)
            If parameter Is Nothing Then Return Nothing

            Return parameter.DataType

        End Function

        ''' <summary>
        ''' Parameters are searched in order by name, while fields go through the case-insensitive
        ''' name dictionary.
        ''' </summary>
        Friend Function FindCommandField(ByVal name As String) As DbFieldBaseInfo
            If ObjectType.IsParametersSupported Then
                Return GetParameterByName(name)
            Else
                Return GetFieldByName(name)
            End If
        End Function

        ''' <summary>
        ''' Marks values stale instead of rebuilding them; the next CommandValues read re-parses
        ''' them from the current text.
        ''' </summary>
        Friend Sub ResetCommandValues()

            _CommandValues.Clear()
            _IsCommandValuesActual = False

        End Sub

        ''' <summary>
        ''' Keyed case-insensitively; holds Excel-typed values, or Nothing for inputs with no value.
        ''' </summary>
        Private _CommandValues As Dictionary(Of String, Object)
        ''' <summary>
        ''' False means _CommandValues no longer matches _CommandText and must be re-extracted
        ''' before use.
        ''' </summary>
        Private _IsCommandValuesActual As Boolean = True
        Friend ReadOnly Property CommandValues As IDictionary(Of String, Object)
            Get
                ' Reading this can parse the command text and, for parameter objects, refresh
                ' value-query contexts.
                If Not _IsCommandValuesActual Then
                    ExtractCommandValues()
                End If

                Return _CommandValues

            End Get
        End Property
        ''' <summary>
        ''' Replaces instead of merges: the dictionary is cleared and marked current first, so the
        ''' merge below does not re-extract old values back over the cleared set.
        ''' </summary>
        Friend Sub SetCommandValues(ByVal values As IDictionary(Of String, Object))

            If Not ObjectType.IsCommandValuesSupported Then Return

            _CommandValues.Clear()
            _IsCommandValuesActual = True

            MergeCommandValues(values)

        End Sub

        ''' <summary>
        ''' Merge command values.
        ''' </summary>
        ''' <param name="values"></param>
        ''' <remarks>If the same key k exists and has a same value in both _CommandValues
        ''' and values, do nothing, else set _CommandValues value from values value.</remarks>
        Friend Sub MergeCommandValues(ByVal values As IDictionary(Of String, Object))

            ' Types without command values ignore the call; stale values are first re-extracted so
            ' the comparison is made against the current text.
            If Not ObjectType.IsCommandValuesSupported Then Return

            If Not _IsCommandValuesActual Then
                ExtractCommandValues()
            End If

            If values.Count = 0 Then Return

            Dim CurrentValue As Object = Nothing
            Dim SomethingChanged As Boolean = False
            For Each parameter As DbFieldBaseInfo In CommandFields
                If String.IsNullOrEmpty(parameter.Name) Then Continue For
                If Not parameter.IsInputParameter Then Continue For
                If Not values.ContainsKey(parameter.Name) Then Continue For

                ' Empty strings are stored as Nothing, so "" and Nothing count as the same value.
                Dim newValue As Object = values(parameter.Name)
                If newValue IsNot Nothing AndAlso TypeOf newValue Is String AndAlso String.IsNullOrEmpty(CType(newValue, String)) Then
                    newValue = Nothing
                End If

                ' Once one value has changed, the remaining matches are written without comparing,
                ' because the text is reset anyway. Example: current Id=5 and incoming Id=5
                ' changes nothing and keeps the text; incoming Id=6 stores 6 and resets the text.
                If SomethingChanged Then
                    _CommandValues(parameter.Name) = newValue
                ElseIf Not _CommandValues.TryGetValue(parameter.Name, CurrentValue) Then
                    _CommandValues(parameter.Name) = newValue
                    SomethingChanged = True
                ElseIf Not Object.Equals(CurrentValue, newValue) Then
                    _CommandValues(parameter.Name) = newValue
                    SomethingChanged = True
                End If
            Next

            If Not SomethingChanged Then Return

            ResetCommandText()

        End Sub

        ''' <summary>
        ''' The reverse of BuildCommandText: compares the current text with the ObjectCode template,
        ''' or parses the query, to recover each input's value as an Excel value.
        ''' </summary>
        Private Sub ExtractCommandValues()

            _CommandValues.Clear()
            _IsCommandValuesActual = True

            Dim Values As New Dictionary(Of String, String)
            If Not String.IsNullOrEmpty(_CommandText) Then

                ' Complex selects have no recoverable values, so they end with an empty, current
                ' dictionary.
                If ObjectType.IsDbComplexSelect Then
                    Return

                ElseIf ObjectType.IsText Then
                    TextParser.ExtractParameterValues(ObjectCode, _CommandText, Values)

                ElseIf ObjectType.IsHttp Then
                    HttpParser.ExtractParameterValues(ObjectCode, _CommandText, Values)

                ElseIf ObjectType.IsOData Then
                    If String.IsNullOrEmpty(ObjectCode) Then
                        ' oData Feed
                        HttpParser.ExtractParameterValues(_CommandText, _CommandText, Values)
                    Else
                        ' oData Function Import
                        HttpParser.ExtractParameterValues(ObjectCode, _CommandText, Values)
                    End If

                ElseIf ObjectType.IsDbCode OrElse ObjectType.IsDbCustomCode Then
                    DbSqlParser.ExtractParameterValues(ObjectCode, Connection.Provider.Server.SqlParameterPattern,
                        _CommandText, Values)

                ElseIf ObjectType.IsRunCmd Then
                    TextParser.ExtractParameterValues(ObjectCode, _CommandText, Values)

                ElseIf ObjectType.IsRunMacro Then
                    TextParser.ExtractParameterValues(ObjectCode, _CommandText, Values)
                Else
                    ' Other object types, such as tables and views, take values from the parsed
                    ' query text.
                    DbSqlParser.ExtractQueryValues(_CommandText, Values)
                End If

            End If

            Dim Value As String = Nothing
            ' Every input parameter gets a key, even without a value, so later lookups by name
            ' succeed; a value is looked up by name and then by ordinal position.
            If ObjectType.IsParametersSupported Then

                For Each parameter In Parameters
                    If Not parameter.IsInputParameter Then Continue For

                    If parameter.DataTypeProperties Is Nothing Then
                        ' Make a parameter can Search in fields.
                        _CommandValues.Add(parameter.Name, Nothing)
                        Continue For
                    End If

                    If Values.TryGetValue(parameter.Name, Value) OrElse
                        Values.TryGetValue(parameter.OrdinalPosition.ToString(), Value) Then
                        Me._CommandValues(parameter.Name) = DbSqlHelper.SqlValueToExcelValue(Value,
                             parameter.DataTypeProperties.ExcelType)
                    Else
                        ' Make a parameter can Search in fields.
                        _CommandValues.Add(parameter.Name, Nothing)
                    End If
                Next
                ' Value-query contexts depend on these values, so they are recomputed after each
                ' extraction.
                UpdateParameterValueQueryContext()
            Else

                ' Fields for Web queries
                For Each field In Fields

                    ' SQL NULL and NOT NULL become the ribbon words "Null" and "Not Null"; fields
                    ' with a parsed value or a value list get a key and are shown on the ribbon,
                    ' and other fields get no key.
                    If Not String.IsNullOrEmpty(field.Name) AndAlso Values.TryGetValue(field.Name, Value) Then
                        If String.Equals(Value, "NULL", StringComparison.OrdinalIgnoreCase) Then
                            _CommandValues(field.Name) = "Null"
                        ElseIf String.Equals(Value, "NOT NULL", StringComparison.OrdinalIgnoreCase) Then
                            _CommandValues(field.Name) = "Not Null"
                        Else
                            _CommandValues(field.Name) = DbSqlHelper.SqlValueToExcelValue(Value,
                                field.DataTypeProperties.ExcelType)
                        End If
                        field.IsOnRibbon = True
                    ElseIf field.HasValues Then
                        _CommandValues.Add(field.Name, Nothing)
                        field.IsOnRibbon = True
                    End If

                Next

            End If

        End Sub

        ''' <summary>
        ''' Reading may trigger re-extraction through CommandValues; an empty name returns Nothing.
        ''' </summary>
        Default Friend Property CommandValue(ByVal name As String) As Object
            Get
                If String.IsNullOrEmpty(name) Then Return Nothing
                Dim value As Object = Nothing
                CommandValues.TryGetValue(name, value)
                Return value
            End Get
            Set(ByVal value As Object)
                Dim oldValue As Object = Nothing
                ' Empty strings are stored as Nothing, matching MergeCommandValues.
                If TypeOf value Is String AndAlso CType(value, String) = "" Then
                    value = Nothing
                End If
                ' The text is reset only when the key is new or the value differs. Example:
                ' setting "" on a key already holding Nothing leaves the cached text in place.
                If Not CommandValues.TryGetValue(name, oldValue) OrElse
                    Not Object.Equals(oldValue, value) Then
                    ResetCommandText()
                    CommandValues(name) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Set parameter value in ribbon terminology.
        ''' get current value from parameters
        ''' </summary>
        Friend Property CommandRibbonValue(ByVal name As String) As String
            Get
                ' Nothing shows as an empty string; known fields format the value with their own
                ' type, other names use the generic conversion.
                Dim value As Object = CommandValue(name)
                If value Is Nothing Then Return String.Empty

                Dim field As DbFieldBaseInfo = FindCommandField(name)
                If field Is Nothing Then
                    Return DbSqlHelper.ExcelValueToRibbonValue(value)
                End If

                Return field.ExcelValueToRibbonString(value)

            End Get
            Set(ByVal value As String)

                ' Unknown names store the raw string; known ones are converted and also stored as
                ' the field's default, so LoadLastParameters offers the same value next time.
                Dim parameter As DbFieldBaseInfo = FindCommandField(name)
                If parameter Is Nothing Then
                    CommandValue(name) = value
                    Return
                End If

                Dim excelValue = parameter.RibbonStringToExcelValue(value)
                CommandValue(name) = excelValue
                parameter.DefaultValue = excelValue

            End Set
        End Property
        ''' <summary>
        ''' Removes a ribbon value from the field's list unless the list is fixed or the name is
        ''' unknown.
        ''' </summary>
        Friend Sub RemoveRibbonValue(ByVal name As String, ByVal value As String)

            Dim parameter As DbFieldBaseInfo = FindCommandField(name)
            If parameter Is Nothing OrElse parameter.IsFixedValues Then Return
            Dim excelValue = parameter.RibbonStringToExcelValue(value)
            parameter.RemoveValue(excelValue)

        End Sub
        Private _CommandText As String
        ''' <summary>
        ''' Clears the cached text and raises CommandTextChanged, which only the protected setter
        ''' clears again.
        ''' </summary>
        Friend Sub ResetCommandText()
            _CommandText = Nothing
            _CommandTextChanged = True
        End Sub

        Protected Friend Property CommandTextChanged As Boolean
            Get
                Return _CommandTextChanged
            End Get
            Protected Set(ByVal value As Boolean)
                _CommandTextChanged = value
            End Set
        End Property
        Private _CommandTextChanged As Boolean
        Friend Property CommandText As String
            Get
                ' Built on demand and cached; when the build yields Nothing, as for menu
                ' separators, the next read builds again.
                If _CommandText Is Nothing Then
                    _CommandText = BuildCommandText()
                End If
                Return _CommandText
            End Get
            Set(ByVal value As String)

                ' Skipped only when assigning Nothing to an object whose text is already reset and
                ' whose values are stale.
                If Not value Is Nothing OrElse
                    Not _CommandText Is Nothing OrElse
                    _IsCommandValuesActual Then
                    ' Plain SQL text, not a URL and not a code, OData or text object, is parsed to
                    ' infer the object type and the query object.
                    If Not String.IsNullOrEmpty(value) AndAlso
                        Not value.StartsWith("http://", StringComparison.OrdinalIgnoreCase) AndAlso
                        Not value.StartsWith("https://", StringComparison.OrdinalIgnoreCase) AndAlso
                        Not ObjectType.IsDbCode AndAlso Not ObjectType.IsDbCustomCode AndAlso
                        Not ObjectType.IsOData AndAlso
                        Not ObjectType.IsText Then
                        Dim commandObjectType As String = DbSqlParser.GetObjectTypeFromCommandText(value)
                        ' The type is replaced when empty, or when it differs from the parsed type
                        ' unless it begins with it or is a table whose text names a VIEW. Example:
                        ' type TABLE with parsed VIEW stays TABLE.
                        If ObjectType.IsEmpty OrElse
                            (Not String.Equals(ObjectType.TypeName, commandObjectType, StringComparison.OrdinalIgnoreCase) AndAlso
                            Not (ObjectType.IsDbTable AndAlso commandObjectType = "VIEW")) AndAlso
                            Not ObjectType.TypeName.StartsWith(commandObjectType, StringComparison.OrdinalIgnoreCase) Then
                            ObjectType.TypeName = commandObjectType
                        End If
                        ' Text that names no object becomes the object's code with type QUERY.
                        QueryObject = DbSqlParser.GetQueryObjectFromCommandText(value)
                        If String.IsNullOrEmpty(QueryObject) Then
                            ObjectCode = value
                            ObjectType.TypeName = "QUERY"
                        End If
                    End If
                    ' The assigned text replaces any built text, and values are marked stale so
                    ' the next read extracts them from it; types without command values are marked
                    ' current with no values.
                    ResetCommandText()
                    ResetCommandValues()
                    _CommandText = value
                    If Not ObjectType.IsCommandValuesSupported Then _IsCommandValuesActual = True

                    If ObjectType.IsDbTableOrView Then
                        ExtractSelectFields()
                    End If
                End If
            End Set
        End Property

        ''' <summary>
        ''' Based on ObjectCode and command values query text.
        ''' </summary>
        ''' <returns></returns>
        Private Function BuildCommandText() As String

            ' Branch order matters: complex select, code, HTTP, text server, text, OData, routine,
            ' separators, run command and macro, then plain selects.
            If ObjectType.IsDbComplexSelect Then
                Return ObjectCode
            End If

            If ObjectType.IsDbCode OrElse ObjectType.IsDbCustomCode Then
                Return DbSqlHelper.FormatExcelSqlCommandEnd(
                    DbQueryBuilderSqlCode.ExpandDbCodeQuery(Connection.Provider.Server, ObjectCode, CommandValues))
            End If

            If ObjectType.IsHttp Then

                Dim value As String
                Dim ValueObject As Object = Nothing

                ' set RootPath if any
                value = GetTerm(ObjectCode, "RootPath=")
                If Not String.IsNullOrEmpty(value) Then
                    Connection.RootPath = value
                Else
                    Connection.RootPath = Nothing
                End If

                ' Pages defaults to 1 and is read only when ObjectCode has a Pages= term; a
                ' "Pages" command value overrides the term. Example: term Pages=5 with no value
                ' gives 5, or 2 when isXE is set; if neither parses, TryParse leaves 0.
                Dim Pages As Integer = 1
                value = GetTerm(ObjectCode, "Pages=")
                If Not String.IsNullOrEmpty(value) Then
                    If CommandValues.TryGetValue("Pages", ValueObject) AndAlso
                        ValueObject IsNot Nothing AndAlso
                        Integer.TryParse(CStr(ValueObject), Pages) Then
                        If Pages > 2 AndAlso isXE Then
                            Pages = 2
                        End If
                    ElseIf Integer.TryParse(value, Pages) AndAlso Pages > 2 AndAlso isXE Then
                        Pages = 2
                    End If
                End If
                Connection.Pages = Pages

                Return HttpParser.BuildQuery(ObjectCode, CommandValues)

            End If

            ' Server-level text sources build the text from the connection's file, a TEXT object
            ' from its file name with the current parameter values, as a URL is built. The
            ' ";CodePage=" suffix is what GetTextSaveKey strips. Example: sales.csv with code page
            ' 1252 gives "sales.csv;CodePage=1252".
            If Connection.Provider.Server.IsText Then
                ' Simple text-based objectType: build CommandText from connection
                Return If(ObjectType.IsText, TextParser.BuildQuery(ObjectCode, CommandValues), Connection.FileName) &
                    If(String.IsNullOrEmpty(Connection.CodePage), "", ";CodePage=" & Connection.CodePage)
            End If

            ' A text object on a server that is not a text server fills its file-name template
            ' with the current values.
            If ObjectType.IsText Then
                Return TextParser.BuildQuery(ObjectCode, CommandValues)
            End If

            ' An OData feed without code is built from schema, name and parameters; with code it
            ' is a function import filled in like a URL template.
            If ObjectType.IsOData Then

                ' build OData query oData-feed
                If String.IsNullOrEmpty(ObjectCode) Then
                    Return ODataQueryBuilder.BuildQuery(Connection, ObjectSchema, ObjectName, ObjectType,
                        Parameters, CommandValues)
                Else
                    Return HttpParser.BuildQuery(ObjectCode, CommandValues)
                End If

            End If

            ' The provider supplies the execute format for the routine type, and the builder fills
            ' in parameters from the current values.
            If ObjectType.IsDbRoutine Then
                Return DbSqlHelper.FormatExcelSqlCommandEnd(
                    New DbQueryBuilderProcedure(Connection.Provider.Server,
                    Connection.Provider.ExecuteFormat(ObjectType.TypeName),
                    QueryObject, ObjectType.TypeName, Parameters).Query(CommandValues))
            End If
            If ObjectType.IsMenuSeparator OrElse ObjectType.IsRunRefresh Then
                ' Command text invalid
                Return Nothing
            End If

            Dim queryText As String

            If ObjectType.IsRunCmd Then

                Return TextParser.BuildQuery(ObjectCode, CommandValues)

            ElseIf ObjectType.IsRunMacro Then

                Return TextParser.BuildQuery(ObjectCode, CommandValues)

            ElseIf QueryObject Is Nothing Then

                ' Without a query object the code is sent as written.
                queryText = ObjectCode ' custom query field

            ElseIf ValueQueryField IsNot Nothing Then

                ' While ValueQueryField is set the text fetches values for that field: through its
                ' named value query, through a normal select when a validation list handler
                ' supplies values, or else through a select of that field's values with a limit of
                ' 1000.
                If Not String.IsNullOrEmpty(ValueQueryField.ValueQueryName) Then

                    queryText = DbQueryBuilderSelect.SelectValuesQuery(Connection.Provider.Server, QueryObject,
                         Fields, CommandValues, ValueQueryField)
                ElseIf ValueQueryField.ValidationListHandler IsNot Nothing Then
                    ' Values from validation list handler
                    queryText = DbQueryBuilderSelect.SelectQuery(Connection.Provider.Server, QueryObject,
                        Fields, CommandValues)
                Else

                    queryText = DbQueryBuilderSelect.SelectFieldValues(Connection.Provider.Server, QueryObject,
                        ValueQueryField.Name, 1000)

                End If

            Else
                queryText = DbQueryBuilderSelect.SelectQuery(Connection.Provider.Server, QueryObject,
                    Fields, CommandValues)
            End If

            Return queryText

        End Function

        ''' <summary>
        ''' Set Fields.SkipSelect according to CommandText.
        ''' </summary>
        Private Sub ExtractSelectFields()

            ' An empty parsed select list is treated as "*", so every field is selected; a field
            ' matches by its raw name or by the server's formatted select form of it.
            If Fields.Count = 0 Then Return
            Dim selectFields As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            DbSqlParser.ParseSelectFields(CommandText, selectFields)
            Dim selectAsterisk = (selectFields.Count = 0)

            For Each field In Fields
                With field
                    If selectAsterisk OrElse selectFields.Contains(.Name) OrElse
                        selectFields.Contains(.DataTypeProperties.FormatSelectField(.Name)) Then
                        field.SkipSelect = False
                    Else
                        field.SkipSelect = True
                    End If
                End With
            Next

        End Sub

        ''' <summary>
        ''' Reads a "name=value" term from a connection-style string. Examples:
        ''' "RootPath=data;Pages=3" with "Pages=" gives "3"; a value in quotes or braces is taken
        ''' whole, including ";". Returns Nothing for empty input and an empty string when the term
        ''' is missing or unterminated.
        ''' </summary>
        <DebuggerStepThrough()>
        Private Shared Function GetTerm(ByVal s As String, ByVal name As String) As String

            If String.IsNullOrEmpty(s) Then Return Nothing
            Dim start As Integer = s.IndexOf(name, StringComparison.OrdinalIgnoreCase)
            If start < 0 Then Return String.Empty
            s = s.Substring(start + name.Length).Trim()
            If String.IsNullOrEmpty(s) Then Return String.Empty

            If s.Substring(0, 1) = """" Then

                If s.Length = 1 OrElse s.IndexOf(""""c, 1) < 0 Then
                    Return String.Empty
                End If

                s = s.Substring(1, s.IndexOf(""""c, 1) - 1).Trim()

            ElseIf s.Substring(0, 1) = "{" Then

                If s.Length = 1 OrElse s.IndexOf("}"c, 1) < 0 Then
                    Return String.Empty
                End If
                s = s.Substring(1, s.IndexOf("}"c, 1) - 1).Trim()

            ElseIf s.IndexOf(";"c) >= 0 Then

                s = s.Substring(0, s.IndexOf(";"c)).Trim()

            End If

            ' A trailing quote left after cutting at ";" is dropped too.
            If s.EndsWith("""", StringComparison.Ordinal) Then
                s = s.Substring(0, s.Length - 1).Trim()
            End If

            Return s

        End Function

#End Region

#Region "Value Queries"
        ''' <summary>
        ''' Starts True so the first call scans; it becomes False when no command field has a
        ''' connected value-query object, after which later calls return at once until it is set
        ''' again.
        ''' </summary>
        Friend Property HasContextValueQueries As Boolean = True
        Friend Sub UpdateParameterValueQueryContext()

            If Not HasContextValueQueries Then Return

            HasContextValueQueries = False
            For Each parameter In CommandFields

                ' Each connected object builds the context from this object's current values, so
                ' its value query can filter on them.
                Dim connectedTable = parameter.ValueQueryConnectedObject
                If connectedTable Is Nothing OrElse
                    Not connectedTable.HasValueQueryParameters Then
                    Continue For
                End If

                HasContextValueQueries = True
                Dim context = connectedTable.GetValueQueryContext(_CommandValues)
                parameter.ValueQueryContext = context

            Next

        End Sub

        ''' <summary>
        ''' Included field during executing a controller query or editting value in parameter layout.
        ''' </summary>
        ''' <remarks>ValueQueryField is set to a clicked field before controller executing
        ''' or Nothing after execute controller query.</remarks>
        Friend Property ValueQueryField As DbFieldBaseInfo

        ''' <summary>
        ''' Cache flag for HasValueQueryParameters; set it to False to force a recompute after
        ''' fields, parameters or values change.
        ''' </summary>
        Friend HasValueQueryParametersCalculated As Boolean = False
        Private _HasValueQueryParameters As Boolean = False
        Friend ReadOnly Property HasValueQueryParameters As Boolean
            Get
                If Not HasValueQueryParametersCalculated Then
                    _HasValueQueryParameters = GetHasValueQueryParameters()
                    HasValueQueryParametersCalculated = True
                End If

                Return _HasValueQueryParameters

            End Get
        End Property

        ''' <summary>
        ''' For parameter objects, any input parameter that is not a context parameter. For fields:
        ''' with no ValueQueryField, any field holding a command value; with one that has no query
        ''' name, or a single field, False; otherwise any other non-context field that the value
        ''' field's owner has a value for.
        ''' </summary>
        Friend Function GetHasValueQueryParameters() As Boolean

            If ObjectType.IsParametersSupported Then
                For Each parameter In Parameters
                    If parameter.IsContextParameter Then Continue For
                    If parameter.IsInputParameter Then
                        Return True
                    End If
                Next
            Else
                If ValueQueryField Is Nothing Then
                    For Each field In Fields
                        If CommandValues.ContainsKey(field.Name) Then Return True
                    Next
                ElseIf String.IsNullOrEmpty(ValueQueryField.ValueQueryName) Then
                    Return False
                ElseIf Fields.Count = 1 Then
                    Return False
                Else
                    ' Value query field(s) selected, but syncronize all other fields
                    Dim queryValues = ValueQueryField.ConnectionInfo.CommandValues
                    For Each field As DbFieldInfo In Fields
                        If String.Equals(field.Name, ValueQueryField.Name, StringComparison.OrdinalIgnoreCase) OrElse
                            field.IsValueContextParameter OrElse
                            Not queryValues.ContainsKey(field.Name) Then Continue For
                        Return True
                    Next
                End If
            End If
            Return False

        End Function

        ''' <summary>
        ''' Joins non-context input fields with non-empty values as "Name = value" in SQL form,
        ''' separated by ", ". Example: Region "West" and Year 2020 may give "Region = 'West', Year
        ''' = 2020" if the server renders them that way; Nothing when no field qualifies.
        ''' </summary>
        Friend Function GetValueQueryContext(ByVal values As IDictionary(Of String, Object)) As String

            Dim contextBuilder As New StringBuilder
            Dim Value As Object = Nothing

            For Each field In CommandFields
                With field
                    If values.TryGetValue(.Name, Value) AndAlso
                        Not .IsContextParameter AndAlso
                        Not .IsValueContextParameter AndAlso
                        .IsInputParameter AndAlso Value IsNot Nothing Then

                        If TypeOf Value IsNot String OrElse
                            Not String.IsNullOrEmpty(CType(Value, String)) Then
                            Value = Connection.Provider.Server.DataTypes.ExcelValueToSqlValue(Value,
                                .DataTypeProperties, field.IsNullable)
                            If contextBuilder.Length > 0 Then
                                contextBuilder.Append(", ")
                            End If
                            contextBuilder.AppendFormat("{0} = ", .Name)
                            contextBuilder.Append(Value)
                        End If

                    End If
                End With
            Next

            Return If(contextBuilder.Length > 0, contextBuilder.ToString(), Nothing)

        End Function

#End Region

#Region "Fields"

        ''' <summary>
        ''' Set once by the host; it must be set before Fields is read with AutoLoad on, since
        ''' invoking an unset delegate throws NullReferenceException.
        ''' </summary>
        Private Shared _StorageLoadFields As StorageLoadFieldsDelegate
        Friend Shared WriteOnly Property StorageLoadFields As StorageLoadFieldsDelegate
            Set(ByVal value As StorageLoadFieldsDelegate)
                WebAuthSecurity.Salt.AppendChar("X"c)
                WebAuthSecurity.IV.AppendChar("X"c)
                WebAuthSecurity.Password.AppendChar("X"c)
                _StorageLoadFields = value
            End Set
        End Property
        ''' <summary>
        ''' The storage loader fills the supplied list for the given schema and name.
        ''' </summary>
        Friend Delegate Sub StorageLoadFieldsDelegate(ByVal workbook As Excel.Workbook, ByVal connection As DbObjectConnection,
            ByVal schema As String, ByVal name As String, ByVal fields As IList(Of DbFieldInfo))

        Friend Property FieldsLoaded As Boolean = False

        Private _Fields As New List(Of DbFieldInfo)
        Friend ReadOnly Property Fields As IList(Of DbFieldInfo)
            Get
                ' FieldsLoaded is set before invoking storage, so reads made during the load
                ' return the list instead of loading again.
                If Not FieldsLoaded AndAlso
                    AutoLoad Then
                    _Fields.Clear()
                    _FieldByNames.Clear()
                    FieldsLoaded = True
                    _StorageLoadFields.Invoke(Workbook, Connection, ObjectSchema, ObjectName, _Fields)
                    ' Falls back to parsing the command text when storage has nothing and the
                    ' add-in is not enabled for the workbook.
                    If _Fields.Count = 0 AndAlso Not AddInGlobal.AddInEnabled(Workbook) Then
                        ExtractFieldsFromCommandText()
                    End If

                    For Each Field In _Fields ' Needed for fields add null handling
                        Field.ConnectionInfo = Me
                    Next

                    ' Select flags are computed only from text already cached, so loading fields
                    ' never builds the command text.
                    If ObjectType.IsDbTableOrView AndAlso
                        Not String.IsNullOrEmpty(_CommandText) Then
                        ExtractSelectFields()
                    End If

                    ' Links list handlers to the new fields; this reads Handlers and may load them
                    ' too.
                    SetValidationListHandlers()
                End If

                Return _Fields
            End Get
        End Property

        ''' <summary>
        ''' Built lazily from Fields and never refreshed on its own: LoadFieldsByName returns once
        ''' it holds any entry, so callers use ReloadFieldsByName after the field list changes.
        ''' </summary>
        Private _FieldByNames As New Dictionary(Of String, DbFieldInfo)(StringComparer.OrdinalIgnoreCase)
        Friend Function TryGetFieldByName(ByVal name As String, ByRef field As DbFieldInfo) As Boolean

            LoadFieldsByName()
            field = Nothing
            ' field is reset to Nothing first, so a miss always returns it as Nothing.
            Return _FieldByNames.TryGetValue(name, field)

        End Function

        Friend Function GetFieldByName(ByVal name As String) As DbFieldInfo

            Dim field As DbFieldInfo = Nothing
            If TryGetFieldByName(name, field) Then
                Return field
            Else

                Return Nothing

            End If

        End Function

        ''' <summary>
        ''' Fields without names are skipped, and of two fields with the same name the later one
        ''' wins.
        ''' </summary>
        Private Sub LoadFieldsByName()

            If _FieldByNames.Count > 0 Then Return

            For Each field In Fields
                If String.IsNullOrEmpty(field.Name) Then Continue For
                _FieldByNames(field.Name) = field
            Next

        End Sub
        Friend Sub ReloadFieldsByName()
            _FieldByNames.Clear()
            LoadFieldsByName()
        End Sub
        ''' <summary>
        ''' Used only for tables and views with cached text; names come from the select list, or,
        ''' when that is empty, for instance with "*", from the value keys parsed from the query.
        ''' </summary>
        Private Sub ExtractFieldsFromCommandText()

            If String.IsNullOrEmpty(_CommandText) OrElse
                Not ObjectType.IsDbTableOrView Then
                Return
            End If

            Dim selectFields As New List(Of String)
            DbSqlParser.ParseSelectFields(_CommandText, selectFields)

            If selectFields.Count = 0 Then
                Dim queryValues As New Dictionary(Of String, String)()
                DbSqlParser.ExtractQueryValues(_CommandText, queryValues)
                selectFields.AddRange(queryValues.Keys)
            End If

            For Each selectField In selectFields
                Dim field As New DbFieldInfo
                field.Name = selectField
                ' Ordinals here are one-based, "1" for the first field, and every field is typed
                ' "variant".
                field.OrdinalPosition = (_Fields.Count + 1).ToString("G", CultureInfo.InvariantCulture)
                field.DataType = "variant"
                _Fields.Add(field)
            Next

        End Sub


#End Region

#Region "Parameters"

        ''' <summary>
        ''' Same contract as StorageLoadFields: it must be set before parameters load with AutoLoad
        ''' on.
        ''' </summary>
        Private Shared _StorageLoadParameters As StorageLoadParametersDelegate
        Friend Shared WriteOnly Property StorageLoadParameters As StorageLoadParametersDelegate
            Set(ByVal value As StorageLoadParametersDelegate)
                WebAuthSecurity.Salt.AppendChar("X"c)
                WebAuthSecurity.IV.AppendChar("X"c)
                WebAuthSecurity.Password.AppendChar("X"c)
                _StorageLoadParameters = value
            End Set
        End Property
        ''' <summary>
        ''' The storage loader fills the supplied list for the given schema and command name.
        ''' </summary>
        Friend Delegate Sub StorageLoadParametersDelegate(ByVal workbook As Excel.Workbook, ByVal connectionInfo As DbObjectConnection,
            ByVal schemaName As String, ByVal commandName As String, ByVal parameters As IList(Of DbParameterInfo))
        Friend Property ParametersLoaded As Boolean = False
        Private _Parameters As New List(Of DbParameterInfo)

        Friend ReadOnly Property Parameters As IList(Of DbParameterInfo)
            Get
                ' The extra empty-list check keeps parameters parsed by ExtractParameters from
                ' being replaced by a storage load.
                If Not ParametersLoaded AndAlso
                    _Parameters.Count = 0 AndAlso
                    AutoLoad Then
                    _Parameters.Clear()
                    ParametersLoaded = True
                    _StorageLoadParameters.Invoke(Workbook, Connection, ObjectSchema, ObjectName, _Parameters)
                    If _Parameters.Count = 0 AndAlso Not AddInGlobal.AddInEnabled(Workbook) Then
                        ' Routine objects fall back to parameter names parsed from their command
                        ' text.
                        ExtractParametersFromCommandText()
                    End If

                    For Each Parameter In _Parameters
                        Parameter.ConnectionInfo = Me
                        ' Each parameter is rebound to Me and gets its saved default and value
                        ' list from DbSaver.
                        DbSaver.LoadValues(Me, Parameter, Parameter.DefaultValue, Parameter.Values)
                    Next

                End If

                Return _Parameters
            End Get
        End Property

        ''' <summary>
        ''' Linear, case-insensitive search that triggers a parameter load on first use; Nothing
        ''' when not found.
        ''' </summary>
        Friend Function GetParameterByName(ByVal name As String) As DbParameterInfo

            For Each parameter In Parameters
                If String.Equals(parameter.Name, name, StringComparison.OrdinalIgnoreCase) Then
                    Return parameter
                End If
            Next

            Return Nothing

        End Function

        ''' <summary>
        ''' Only routines with cached text; names come from the server's parameter pattern, numbered
        ''' from "1" and typed "variant".
        ''' </summary>
        Private Sub ExtractParametersFromCommandText()

            If String.IsNullOrEmpty(_CommandText) OrElse
                Not ObjectType.IsDbRoutine Then
                Return
            End If

            Dim parameterNames As New List(Of String)
            DbSqlParser.ExtractParameterNames(_CommandText, Connection.Provider.Server.SqlParameterPattern,
                parameterNames)

            For Each parameterName In parameterNames
                Dim parameter As New DbParameterInfo
                parameter.Name = parameterName
                parameter.OrdinalPosition = (_Parameters.Count + 1).ToString("G", CultureInfo.InvariantCulture)
                parameter.DataType = "variant"
                _Parameters.Add(parameter)
            Next

        End Sub


#End Region

#Region "Handlers"

        Private _HandlersLoaded As Boolean = False
        ''' <summary>
        ''' Setting the flag also clears HandlersCalculated, so the handler flags are recomputed on
        ''' next read.
        ''' </summary>
        Friend Property HandlersLoaded As Boolean
            Get
                Return _HandlersLoaded
            End Get
            Set(ByVal value As Boolean)
                _HandlersLoaded = value
                HandlersCalculated = False
            End Set
        End Property
        Protected _Handlers As New List(Of DbHandlerInfo)
        ''' <summary>
        ''' DbSaver.LoadHandlers gets this object to load its handlers, after which the flags are
        ''' derived; HandlersLoaded is already True, so CalculateHandlers reading Handlers does not
        ''' load again.
        ''' </summary>
        Friend ReadOnly Property Handlers As IList(Of DbHandlerInfo)
            Get
                If Not HandlersLoaded AndAlso
                    AutoLoad Then
                    _Handlers.Clear()
                    HandlersLoaded = True
                    DbSaver.LoadHandlers(Me)
                    CalculateHandlers()
                End If

                Return _Handlers
            End Get
        End Property

        ''' <summary>
        ''' After saving, the flags are recomputed from the current handler list.
        ''' </summary>
        Friend Sub SaveHandlers()
            DbSaver.SaveHandlers(Me)
            HandlersCalculated = False
            CalculateHandlers()
        End Sub

        Private HandlersCalculated As Boolean = False
        ''' <summary>
        ''' Runs once per load: it resets every flag and sets one for each event type found, and
        ''' marks fields named by DoNotSelect and DoNotSave handlers through the name dictionary,
        ''' which is built first so those lookups can succeed.
        ''' </summary>
        Private Sub CalculateHandlers()

            If HandlersCalculated Then Return

            LoadFieldsByName()
            HandlersCalculated = True
            _HasHandlersOfActionsMenu = False
            _HasHandlersOfContextMenu = False
            _HasHandlersOfDoubleClick = False
            _HasHandlersOfSelectionChange = False
            _HasHandlersOfSheetChange = False
            _HasHandlersOfValidationLists = False
            _HasHandlersOfSelectionLists = False
            _HasHandlersOfDoNotChange = False
            _HasHandlersOfDoNotSave = False
            _HasHandlersOfFormulas = False
            _HasHandlersOfFormulaValues = False
            _HasHandlersOfProtectRows = False

            Dim dbField As DbFieldInfo = Nothing
            For Each handler In Handlers
                Select Case handler.EventType
                    Case DbHandlerInfo.DbEventType.Actions : _HasHandlersOfActionsMenu = True
                    Case DbHandlerInfo.DbEventType.ContextMenu : _HasHandlersOfContextMenu = True
                    Case DbHandlerInfo.DbEventType.DoubleClick : _HasHandlersOfDoubleClick = True
                    Case DbHandlerInfo.DbEventType.SelectionChange : _HasHandlersOfSelectionChange = True
                    Case DbHandlerInfo.DbEventType.Change : _HasHandlersOfSheetChange = True
                    Case DbHandlerInfo.DbEventType.ValidationList : _HasHandlersOfValidationLists = True
                    Case DbHandlerInfo.DbEventType.SelectionList : _HasHandlersOfSelectionLists = True
                    Case DbHandlerInfo.DbEventType.Formula : _HasHandlersOfFormulas = True
                    Case DbHandlerInfo.DbEventType.FormulaValue : _HasHandlersOfFormulaValues = True
                    ' DoNotSelect has no HasHandlersOf flag; it only marks the named field.
                    Case DbHandlerInfo.DbEventType.DoNotSelect
                        If _FieldByNames.TryGetValue(handler.ColumnName, dbField) Then
                            dbField.DoNotSelect = True
                        End If
                    Case DbHandlerInfo.DbEventType.DoNotSave
                        _HasHandlersOfDoNotSave = True
                        If _FieldByNames.TryGetValue(handler.ColumnName, dbField) Then
                            dbField.DoNotSave = True
                        End If
                    Case DbHandlerInfo.DbEventType.DoNotChange
                        _HasHandlersOfDoNotChange = True
                    Case DbHandlerInfo.DbEventType.ProtectRows
                        _HasHandlersOfProtectRows = True
                End Select
            Next

        End Sub

        Private _HasHandlersOfActionsMenu As Boolean
        ''' <summary>
        ''' Each HasHandlersOf getter calls CalculateHandlers first, so the flags are current even
        ''' when nothing has read Handlers yet.
        ''' </summary>
        Friend ReadOnly Property HasHandlersOfActionsMenu As Boolean
            Get
                CalculateHandlers()
                Return _HasHandlersOfActionsMenu
            End Get
        End Property

        Private _HasHandlersOfContextMenu As Boolean
        Friend ReadOnly Property HasHandlersOfContextMenu As Boolean
            Get
                CalculateHandlers()
                Return _HasHandlersOfContextMenu
            End Get
        End Property

        Private _HasHandlersOfDoubleClick As Boolean
        Friend ReadOnly Property HasHandlersOfDoubleClick As Boolean
            Get
                CalculateHandlers()
                Return _HasHandlersOfDoubleClick
            End Get
        End Property

        Private _HasHandlersOfSelectionChange As Boolean
        Friend ReadOnly Property HasHandlersOfSelectionChange As Boolean
            Get
                CalculateHandlers()
                Return _HasHandlersOfSelectionChange
            End Get
        End Property

        Private _HasHandlersOfSheetChange As Boolean
        Friend ReadOnly Property HasHandlersOfSheetChange As Boolean
            Get
                CalculateHandlers()
                Return _HasHandlersOfSheetChange
            End Get
        End Property

        Private _HasHandlersOfValidationLists As Boolean
        Friend ReadOnly Property HasHandlersOfValidationLists As Boolean
            Get
                CalculateHandlers()
                Return _HasHandlersOfValidationLists
            End Get
        End Property

        Private _HasHandlersOfSelectionLists As Boolean
        Friend ReadOnly Property HasHandlersOfSelectionLists As Boolean
            Get
                CalculateHandlers()
                Return _HasHandlersOfSelectionLists
            End Get
        End Property

        ''' <summary>
        ''' True when either list kind exists, computed from the same flags.
        ''' </summary>
        Friend ReadOnly Property HasHandlersOfValidationOrSelectionLists As Boolean
            Get
                CalculateHandlers()
                Return _HasHandlersOfValidationLists OrElse _HasHandlersOfSelectionLists
            End Get
        End Property

        Private _HasHandlersOfDoNotChange As Boolean
        Friend ReadOnly Property HasHandlersOfDoNotChange As Boolean
            Get
                CalculateHandlers()
                Return _HasHandlersOfDoNotChange
            End Get
        End Property

        Private _HasHandlersOfDoNotSave As Boolean
        Friend ReadOnly Property HasHandlersOfDoNotSave As Boolean
            Get
                CalculateHandlers()
                Return _HasHandlersOfDoNotSave
            End Get
        End Property

        Private _HasHandlersOfFormulas As Boolean
        Friend ReadOnly Property HasHandlersOfFormulas As Boolean
            Get
                CalculateHandlers()
                Return _HasHandlersOfFormulas
            End Get
        End Property
        Private _HasHandlersOfFormulaValues As Boolean
        Friend ReadOnly Property HasHandlersOfFormulaValues As Boolean
            Get
                CalculateHandlers()
                Return _HasHandlersOfFormulaValues
            End Get
        End Property
        Private _HasHandlersOfProtectRows As Boolean
        Friend ReadOnly Property HasHandlersOfProtectRows As Boolean
            Get
                CalculateHandlers()
                Return _HasHandlersOfProtectRows
            End Get
        End Property

        ''' <summary>
        ''' Only for tables and views: links each command field to the ValidationList or
        ''' SelectionList handler for its column, with later handlers for a column overriding
        ''' earlier ones.
        ''' </summary>
        Friend Sub SetValidationListHandlers()

            If Not ObjectType.IsDbTableOrView Then Return

            ' This dictionary uses the default comparer, so column names must match field names
            ' with the same case, unlike the case-insensitive field lookups.
            Dim listHandlers As New Dictionary(Of String, DbHandlerInfo)

            For Each handler In Handlers
                If handler.EventType = DbHandlerInfo.DbEventType.ValidationList OrElse
                    handler.EventType = DbHandlerInfo.DbEventType.SelectionList Then
                    If handler.ColumnName IsNot Nothing Then
                        listHandlers(handler.ColumnName) = handler
                    End If
                End If
            Next

            Dim handlerInfo As DbHandlerInfo = Nothing
            ' Fields with no matching handler keep whatever ValidationListHandler they already
            ' had.
            For Each field In CommandFields
                If String.IsNullOrEmpty(field.Name) Then Continue For
                If Not listHandlers.TryGetValue(field.Name, handlerInfo) Then
                    Continue For
                End If

                field.ValidationListHandler = handlerInfo
            Next

        End Sub

#End Region

    End Class

End Namespace
