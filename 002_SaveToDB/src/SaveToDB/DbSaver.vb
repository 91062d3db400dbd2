' Stores add-in configuration for an Excel workbook as two-dimensional arrays, each under a text
' key, in the "SaveToDB_Data" sheet, using WorkbookAsDB.SaveArray, LoadArray, HasData and
' ClearData. Each Save method fills a zero-based array with one row per item, and the matching
' Load method reads the returned array from index 1, one above the saved index in both dimensions.
' Private key builders compose keys from the connection's ServerKey and DatabaseKey and from
' object names, and ChangeObjectConnection rewrites those keys in place when a connection changes.
' Each Save, Load, Clear and Has method returns early or writes nothing when
' AddInGlobal.AddInEnabled reports the add-in disabled for the workbook. The converters at the end
' add apostrophe prefixes so that strings stay text when they pass through cells.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core
Imports Galtario.ExcelStorage
Imports Galtario.Data
Imports System.Globalization

Namespace SaveToDB
    '''
    ''' Routines for saving configuration data to a worksheet that is never shown.
    ''' This sheet can be exported if the workbook is upgraded.
    ''' 
    Friend NotInheritable Class DbSaver
        '''
        ''' Trace switch for debugging the excel events required by the addin
        '''
        Friend Shared Property DebugEvents() As New BooleanSwitch("DebugDbSaver", "Debug DbSaver")

        ''' <summary>
        ''' The private constructor keeps the class from being instantiated, so every member is
        ''' reached through the class name as Shared.
        ''' </summary>
        Private Sub New()

        End Sub

        '''
        ''' Returns the keys needed to save the values
        '''
        Private Shared Function WorkbookOptionsKey() As String
            ' Fixed key for the single workbook-options entry; it has no variable part, so a
            ' workbook holds at most one such entry.
            Return "Workbook Options"
        End Function

        ''' <summary>
        ''' Fixed key, so each workbook keeps a single last-connection entry that every save
        ''' targets.
        ''' </summary>
        Private Shared Function LastConnectionKey() As String
            Return "Last Connect to DB values"
        End Function

        ''' <summary>
        ''' Builds the key of a cached object list for one server, database and query list. Example:
        ''' ServerKey "s", DatabaseKey "d" and queryList "q" give "Objects of query object [d.q] on
        ''' server [s]"; the server is argument 0 but appears last in the text.
        ''' </summary>
        Private Shared Function ObjectsKey(ByVal connection As DbObjectConnection, _
                                           ByVal queryList As String) As String
            Return String.Format(CultureInfo.InvariantCulture, _
                                 "Objects of query object [{1}.{2}] on server [{0}]", _
                                 connection.ServerKey, connection.DatabaseKey, queryList)
        End Function

        ''' <summary>
        ''' Fixed key shared by SaveDbListObjects and LoadDbListObjects; all stored tables of the
        ''' workbook share one array, one row per table.
        ''' </summary>
        Private Shared Function DbListObjectsKey() As String
            Return "ListObjects"
        End Function

        ''' <summary>
        ''' Fixed key for the task part array; all task parts of the workbook share one entry.
        ''' </summary>
        Private Shared Function TaskPartsKey() As String
            Return "TaskParts"
        End Function

        ''' <summary>
        ''' Fixed key for the grid column layout array, shared by all grid columns of the workbook.
        ''' </summary>
        Private Shared Function TableColumnsKey() As String
            Return "TableColumns"
        End Function

        ''' <summary>
        ''' Key for the header translations of one object on one worksheet, so the same object on
        ''' two sheets keeps separate translations; renaming the sheet changes the key and hides the
        ''' stored entry.
        ''' </summary>
        Private Shared Function ColumnTranslationKey(ByVal objectKey As String, _
                                                     ByVal sheetName As String) As String
            Return String.Format(CultureInfo.InvariantCulture, _
                                 "Column translation of object [{0}] on sheet [{1}]", _
                                 objectKey, sheetName)
        End Function

        ''' <summary>
        ''' Key for the stored field list of an object. When the server lacks schemas, schema
        ''' becomes Nothing, which String.Format renders as empty text: ServerKey "s", DatabaseKey
        ''' "d" and name "t" give "Fields of object [d..t] on server [s]" whatever schema was
        ''' passed.
        ''' </summary>
        Private Shared Function FieldsKey(ByVal connection As DbObjectConnection, _
                                          ByVal schema As String, _
                                          ByVal name As String) As String
            ' schema is not supported by all servers
            If Not connection.Provider.Server.IsSchemaSupported Then schema = Nothing

            Return String.Format(CultureInfo.InvariantCulture, _
                                 "Fields of object [{1}.{2}.{3}] on server [{0}]", _
                                 connection.ServerKey, connection.DatabaseKey, schema, name)
        End Function

        ''' <summary>
        ''' Same layout as FieldsKey, but with a "Parameters" prefix, so the fields and the
        ''' parameters of one object are stored under distinct keys.
        ''' </summary>
        Private Shared Function ParametersKey(ByVal connection As DbObjectConnection, _
                                              ByVal schema As String, _
                                              ByVal name As String) As String
            ' schema is not supported by all servers
            If Not connection.Provider.Server.IsSchemaSupported Then schema = Nothing

            Return String.Format(CultureInfo.InvariantCulture, _
                                 "Parameters of object [{1}.{2}.{3}] on server [{0}]", _
                                 connection.ServerKey, connection.DatabaseKey, schema, name)
        End Function

        ''' <summary>
        ''' Key for stored field or parameter values. It contains the fragments "object
        ''' [database.objectKey]" and "on server [...]", which are the texts ChangeObjectConnection
        ''' searches for, so these keys follow a connection change.
        ''' </summary>
        Private Shared Function ValuesKey(ByVal connection As DbObjectConnection, _
                                          ByVal objectKey As String, _
                                          ByVal parameterName As String, _
                                          ByVal valueQueryContext As String) _
         As String
            ' Without a value query context the short form is used; with a context, it is inserted
            ' as "with [...]", so one parameter can hold a separate stored list for each context.
            If String.IsNullOrEmpty(valueQueryContext) Then
                Return String.Format(CultureInfo.InvariantCulture, _
                                     "User parameter values of object [{1}.{2}] parameter [{3}] on server [{0}]", _
                                     connection.ServerKey, connection.DatabaseKey, objectKey, parameterName)
            Else
                Return String.Format(CultureInfo.InvariantCulture, _
                                     "User parameter values of object [{1}.{2}] parameter [{3}] with [{4}] on server [{0}]", _
                                     connection.ServerKey, connection.DatabaseKey, objectKey, parameterName, valueQueryContext)
            End If
        End Function

        ''' <summary>
        ''' Uses the same "object [database.objectKey]" and "on server [...]" fragments as
        ''' ValuesKey, which lets ChangeObjectConnection rewrite handler keys as well.
        ''' </summary>
        Private Shared Function HandlersKey(ByVal connection As DbObjectConnection, _
                                            ByVal objectKey As String) As String

            Return String.Format(CultureInfo.InvariantCulture, _
                                 "Event handlers of object [{1}.{2}] on server [{0}]", _
                                 connection.ServerKey, connection.DatabaseKey, objectKey)
        End Function

        '''
        ''' Save the workbook options
        '''
        Friend Shared Sub SaveWorkbookOptions(ByVal wb As Excel.Workbook, _
                                              ByVal dataLanguage As String, _
                                              ByVal encryptPasswords As Boolean?)
            Dim key As String = WorkbookOptionsKey()

            If Not AddInGlobal.AddInEnabled(wb) Then
                ' the addin removes the options at disable
            Else
                ' One row with two columns: the data language in column 0 and the nullable
                ' password flag in column 1. LoadWorkbookOptions reads them back as (1, 1) and (1,
                ' 2).
                Dim values(0, 1) As Object
                values(0, 0) = dataLanguage
                values(0, 1) = encryptPasswords

                WorkbookAsDB.SaveArray(wb, "SaveToDB_Data", key, values)
            End If
        End Sub

        '''
        ''' Load the workbook options
        ''' The existing options are changed, not changed if not found
        '''
        Friend Shared Function LoadWorkbookOptions(ByVal wb As Excel.Workbook, _
                                                   ByRef dataLanguage As String, _
                                                   ByRef encryptPasswords As Boolean?) _
         As Boolean
            Dim key As String = WorkbookOptionsKey()

            If Not AddInGlobal.AddInEnabled(wb) Then
                ' the addin removes the options at disable
                Return False
            Else
                ' Two columns are requested, matching the two saved. Nothing means no entry
                ' exists; the ByRef arguments then keep their incoming values and the function
                ' returns False.
                Dim values(,) As Object = WorkbookAsDB.LoadArray(wb, "SaveToDB_Data", key, 2)

                If values IsNot Nothing Then
                    dataLanguage = ConfigString(values(1, 1))
                    ' Anything that does not come back as a Boolean loads as False, so a stored
                    ' entry never yields Nothing for this flag.
                    encryptPasswords = If(TypeOf values(1, 2) Is Boolean, CBool(values(1, 2)), False)
                    Return True
                Else
                    Return False
                End If
            End If
        End Function

        '''
        ''' Save the last used connection
        '''
        Friend Shared Sub SaveLastConnection(ByVal wb As Excel.Workbook, _
                                             ByVal connection As DbObjectConnection, _
                                             ByVal queryList As String)
            Dim key As String = LastConnectionKey()

            If Not AddInGlobal.AddInEnabled(wb) Then
                ' the addin removes the options at disable
            Else
                ' Six string columns: server, integrated security as "True"/"False", user name,
                ' database, query list and provider ID. Column 3 falls back to FullFileName when
                ' Database is empty, so a file-based connection keeps its file path in the
                ' database slot.
                Dim values(0, 5) As String
                With connection
                    values(0, 0) = .Server
                    values(0, 1) = .IntegratedSecurity.ToString
                    values(0, 2) = .UserName
                    values(0, 3) = If(String.IsNullOrEmpty(.Database), .FullFileName, .Database)
                    values(0, 4) = queryList
                    values(0, 5) = .Provider.ProviderID
                End With

                WorkbookAsDB.SaveArray(wb, "SaveToDB_Data", key, values)
            End If
        End Sub

        '''
        ''' Loads the last used connection
        '''
        Friend Shared Sub LoadLastConnection(ByVal wb As Excel.Workbook, _
                                             ByVal connection As DbObjectConnection, _
                                             ByRef queryList As String)
            Dim key As String = LastConnectionKey()

            If Not AddInGlobal.AddInEnabled(wb) Then
                ' the addin removes the options at disable
            Else
                ' Six columns are requested, so saved column c arrives as column c + 1. When
                ' nothing is stored, the connection and queryList are left untouched.
                Dim values(,) As Object = WorkbookAsDB.LoadArray(wb, "SaveToDB_Data", key, 6)

                If values IsNot Nothing Then
                    ' The provider is assigned first, from column 6, through ExcelValueToProvider,
                    ' so an entry holding a numeric code or a short name still resolves to a
                    ' provider string.
                    connection.Provider = DbProviders.GetProvider(ExcelValueToProvider(values(1, 6)))
                    connection.Server = ConfigString(values(1, 1))
                    ' CBool parses the "True"/"False" text that SaveLastConnection wrote with
                    ' ToString.
                    connection.IntegratedSecurity = CBool(values(1, 2))
                    connection.UserName = Trim(ConfigString(values(1, 3)))
                    ' Column 4 may hold the file name saved from FullFileName; it is assigned to
                    ' Database either way.
                    connection.Database = ConfigString(values(1, 4))
                    queryList = ConfigString(values(1, 5))
                End If
            End If
        End Sub

        '''
        ''' Returns the provider
        '''
        Friend Shared Function ExcelValueToProvider(ByVal value As Object) As String
            ' A missing value gets the same provider string as codes 0 to 2.
            If value Is Nothing Then
                Return "Provider=SQLOLEDB"
            End If

            ' CStr turns a stored number into its text, so a numeric cell holding 3 matches "3".
            ' Codes 0 to 2 and two of the names share one provider string; codes 3 to 6 and their
            ' names each have their own. Any other value is returned unchanged, so a stored full
            ' provider string passes straight through to DbProviders.GetProvider.
            Select Case CStr(value)
                Case "SqlServer", "0", "1"
                    Return "Provider=SQLOLEDB"
                Case "SqlServerOleDb", "2"
                    Return "Provider=SQLOLEDB"
                Case "OracleMSDA", "3"
                    Return "Provider=MSDAORA"
                Case "OracleOleDb", "4"
                    Return "Provider=ORAOLEDB"
                Case "Db2OleDb", "5"
                    Return "Provider=DB2OLEDB"
                Case "Db2IBM", "6"
                    Return "Provider=IBMDADB2"
                Case Else
                    Return CStr(value)
            End Select
        End Function

        '''
        ''' Save the given list of objects
        '''
        Friend Shared Sub SaveObjects(Of T As IDbObjectInfo) _
         (ByVal wb As Excel.Workbook, _
          ByVal connection As DbObjectConnection, _
          ByVal queryList As String, _
          ByVal list As ICollection(Of T))
            Dim key As String = ObjectsKey(connection, queryList)

            If Not AddInGlobal.AddInEnabled(wb) Then
                ' the addin removes the options at disable
            Else
                ' One row per item with thirteen columns, 0 to 12. Columns 0 and 1 stay empty and
                ' the row contents start at column 2. For an empty list the upper bound is -1,
                ' which gives an array with no rows.
                Dim data(list.Count - 1, 12) As String

                ' i starts at -1 and is raised before each row is written, so the first item fills
                ' row 0.
                Dim i As Integer = -1
                For Each item As IDbObjectInfo In list
                    i += 1
                    With item
                        data(i, 2) = .ObjectSchema
                        data(i, 3) = .ObjectName
                        data(i, 4) = .ObjectType.TypeName
                        data(i, 5) = .InsertProcedure
                        data(i, 6) = .UpdateProcedure
                        data(i, 7) = .DeleteProcedure
                        ' Translated texts pass through ConfigStringToStorageValue so that a
                        ' leading apostrophe in the text survives being written to a cell.
                        data(i, 8) = ConfigStringToStorageValue(.TranslatedName)
                        data(i, 9) = ConfigStringToStorageValue(.TranslatedDescription)
                        data(i, 10) = ConfigStringToStorageValue(.TranslatedComment)
                        data(i, 11) = .EditProcedureType
                        data(i, 12) = .ObjectCode
                    End With
                Next item

                ' No row count is passed, so every list item becomes a stored row.
                WorkbookAsDB.SaveArray(wb, "SaveToDB_Data", key, data)
            End If
        End Sub

        '''
        ''' Load the list of objects. Multiple queries can use the
        ''' same list 
        '''
        Friend Shared Sub LoadObjects(ByVal wb As Excel.Workbook, _
                                      ByVal connection As DbObjectConnection, _
                                      ByVal queryList As String, _
                                      ByVal list As IList(Of DbObjectInfo))
            Dim key As String = ObjectsKey(connection, queryList)

            If Not AddInGlobal.AddInEnabled(wb) Then
                ' the addin removes the options at disable
            Else
                ' Thirteen columns are requested, and saved column c is read as c + 1. For
                ' example, the schema saved at 2 is read from 3 and the object code saved at 12 is
                ' read from 13.
                Dim values(,) As Object = WorkbookAsDB.LoadArray(wb, "SaveToDB_Data", key, 13)

                If values IsNot Nothing Then
                    ' Items are appended without clearing list, so the caller decides whether
                    ' earlier content stays. When nothing is stored, list is unchanged.
                    For i As Integer = 1 To values.GetUpperBound(0)
                        Dim item As New DbObjectInfo
                        With item
                            .ObjectType.TypeName = ConfigString(values(i, 5))
                            .ObjectCode = ConfigString(values(i, 13))
                            .ObjectSchema = ConfigString(values(i, 3))
                            .ObjectName = ConfigString(values(i, 4))
                            .InsertProcedure = ConfigString(values(i, 6))
                            .UpdateProcedure = ConfigString(values(i, 7))
                            .DeleteProcedure = ConfigString(values(i, 8))
                            .TranslatedName = ConfigString(values(i, 9))
                            .TranslatedDescription = ConfigString(values(i, 10))
                            .TranslatedComment = ConfigString(values(i, 11))
                            .EditProcedureType = ConfigString(values(i, 12))
                        End With

                        list.Add(item)
                    Next i
                End If
            End If
        End Sub

        '''
        ''' Change the connection part of the key of the objects saved under the original fields
        '''
        Friend Shared Sub ChangeObjectConnection(ByVal connectionInfo As DbConnectedObjectInfo, _
                                                 ByVal objectSaveKey As String, _
                                                 ByVal connection As DbObjectConnection)
            If Not AddInGlobal.AddInEnabled(connectionInfo.Workbook) Then
                ' the addin removes the options at disable
                Return
            End If

            ' Builds four fragments: the old and new "on server [...]" texts and the old and new
            ' "object [database.objectSaveKey]" texts. These match the parts written by ValuesKey
            ' and HandlersKey.
            Dim oldServerText As String = String.Format(CultureInfo.InvariantCulture, _
                                                        "on server [{0}]", _
                                                        connectionInfo.Connection.ServerKey)
            Dim newServerText As String = String.Format(CultureInfo.InvariantCulture, _
                                                        "on server [{0}]", _
                                                        connection.ServerKey)
            Dim oldObjectText As String = String.Format(CultureInfo.InvariantCulture, _
                                                        "object [{0}.{1}]", _
                                                        connectionInfo.Connection.DatabaseKey, _
                                                        objectSaveKey)
            Dim newObjectText As String = String.Format(CultureInfo.InvariantCulture, _
                                                        "object [{0}.{1}]", _
                                                        connection.DatabaseKey, _
                                                        objectSaveKey)
            ' Keys are kept in column 1 of the data sheet, so that column is the search range.
            Dim ws As Excel.Worksheet = DirectCast(connectionInfo.Workbook.Sheets("SaveToDB_Data"), Excel.Worksheet)
            Dim xlApp As Excel.Application = ws.Application
            Dim rangeOptions As Excel.Range = CType(ws.Columns(1), Excel.Range)
            ' Events are switched off while cells are rewritten so the edits do not fire workbook
            ' event handlers. The Finally block switches them back on only if they were on at the
            ' start.
            Dim oldEnableEvents As Boolean = xlApp.EnableEvents

            If oldEnableEvents Then xlApp.EnableEvents = False
            Try
                ' Partial, case-insensitive search of cell values for the old object fragment, row
                ' by row, starting after the first cell of the column.
                Dim cell As Excel.Range = rangeOptions.Find(oldObjectText, _
                                                            rangeOptions.Cells(1), _
                                                            Excel.XlFindLookIn.xlValues, _
                                                            Excel.XlLookAt.xlPart, _
                                                            Excel.XlSearchOrder.xlByRows, _
                                                            Excel.XlSearchDirection.xlNext, _
                                                            False, _
                                                            , _
                                                            False)
                ' Find and FindNext wrap back to the top after the last match. The loop therefore
                ' remembers the last row it visited and ends once a match is not below it.
                Dim prevRow As Integer = 0

                Do While cell IsNot Nothing
                    ' if the search goes round, we stop
                    If cell.Row <= prevRow Then Return
                    prevRow = cell.Row

                    Dim value As String = CStr(cell.Value)
                    ' Only keys that also carry the old server fragment are rewritten, and both
                    ' fragments are replaced in the same value. Example: "... object [d1.k] on
                    ' server [s1]" with new keys d2 and s2 becomes "... object [d2.k] on server
                    ' [s2]".
                    If InStr(value, oldServerText, CompareMethod.Text) > 0 Then
                        cell.Value = value.Replace(oldServerText, newServerText) _
                                          .Replace(oldObjectText, newObjectText)
                    End If

                    ' FindNext continues after the current cell, using the settings of the first
                    ' Find.
                    cell = rangeOptions.FindNext(cell)
                Loop
            Finally
                If oldEnableEvents Then xlApp.EnableEvents = oldEnableEvents
            End Try
        End Sub

        '''
        ''' Save the list of objects
        '''
        Friend Shared Sub SaveDbListObjects(ByVal wb As Excel.Workbook, _
                                            ByVal list As IDictionary(Of String, DbListObject))
            Dim key As String = DbListObjectsKey()

            If Not AddInGlobal.AddInEnabled(wb) Then
                ' the addin removes the options at disable
                Return
            End If

            ' The encryption flag is taken from the workbook of the first stored table and then
            ' applied to every row.
            Dim encryptPasswords As Boolean = False

            ' With this in force, a property read that fails skips only that statement, leaving
            ' its array cell empty, and the loop goes on to the next statement.
            On Error Resume Next

            ' only one list object per workbook is stored now
            Dim data(list.Count - 1, 21) As Object
            ' i counts stored rows only. It is raised after a row is filled, so at the end it
            ' equals the number of rows written and is passed to SaveArray to drop the unused
            ' tail.
            Dim i As Integer = 0
            For Each item As DbListObject In list.Values
                ' A row is kept only for a connected or mergeable table that is still alive. Other
                ' tables leave no row and do not advance i.
                If item.IsConnectedTable OrElse item.IsMergeable Then
                    ' do not store the hidden dbadmintbl
                    If item.IsAlive Then
                        With item
                            If i = 0 Then encryptPasswords = item.DbWorkbook.EncryptPasswords

                            ' Column 0 holds IndexName, which LoadDbListObjects uses as the
                            ' dictionary key to find the table again.
                            data(i, 0) = .IndexName

                            If item.IsConnectedTable Then
                                data(i, 1) = .QueryList
                                data(i, 2) = .QueryLocked
                                data(i, 3) = .QueryObject
                                data(i, 4) = .ObjectType.TypeName
                                data(i, 5) = .InsertProcedure
                                data(i, 6) = .UpdateProcedure
                                data(i, 7) = .DeleteProcedure
                                data(i, 11) = .EditProcedureType
                                data(i, 12) = .ObjectCode
                                ' Connection string, command text and auth data are written only
                                ' for tables without a database query table. LoadDbListObjects
                                ' restores the connection from these columns for such tables.
                                If Not .HasDatabaseQueryTable Then
                                    ' The connection string is passed through PasswordProtection
                                    ' with the workbook's encryption flag; LoadDbListObjects
                                    ' reverses this with UnprotectConnectionString.
                                    data(i, 8) = PasswordProtection.ProtectConnectionString _
                                                  (.Connection.ExcelConnectionString, encryptPasswords)
                                    data(i, 9) = .CommandText
                                    data(i, 10) = .AuthData
                                End If
                                data(i, 18) = .InsertProcedureType.TypeName
                                data(i, 19) = .UpdateProcedureType.TypeName
                                data(i, 20) = .DeleteProcedureType.TypeName
                            End If

                            ' Merge settings, the save-as file name and the selection list
                            ' formulas are written for every kept table, whether connected or only
                            ' mergeable. The merge connection string is protected the same way as
                            ' the main one.
                            data(i, 13) = PasswordProtection.ProtectConnectionString(.MergeConnectionString, encryptPasswords)
                            data(i, 14) = .MergeObjectSchema
                            data(i, 15) = .MergeObjectName
                            data(i, 16) = .MergeObjectTypeName
                            data(i, 17) = .SaveAsFileName
                            data(i, 21) = .SelectionListFormulasAsString

                            i += 1
                        End With
                    End If
                End If
            Next item

            ' Only the first i rows are saved, one for each kept table.
            WorkbookAsDB.SaveArray(wb, "SaveToDB_Data", key, data, i)
        End Sub

        '''
        ''' Load the list of objects
        '''
        Friend Shared Sub LoadDbListObjects(ByVal wb As Excel.Workbook, _
                                            ByVal list As IDictionary(Of String, DbListObject))
            Dim key As String = DbListObjectsKey()

            If Not AddInGlobal.AddInEnabled(wb) Then
                ' the addin removes the options at disable
                Return
            End If

            ' only one list object per workbook is stored now
            Dim values(,) As Object = WorkbookAsDB.LoadArray(wb, "SaveToDB_Data", key, 22)

            ' Twenty-two columns are requested, so each saved column c is read as c + 1.
            If values IsNot Nothing Then
                For i As Integer = 1 To values.GetUpperBound(0)
                    ' Rows without an IndexName, or whose IndexName is not a key of list, are
                    ' skipped. Loading only updates tables already in the dictionary and never
                    ' adds new ones.
                    Dim indexName As String = ConfigString(values(i, 1))

                    If Not String.IsNullOrEmpty(indexName) Then
                        Dim item As DbListObject = Nothing
                        If list.TryGetValue(indexName, item) Then
                            With item
                                ' an empty connection is possible if the ConnectedTable is deleted
                                Dim connectionString As String = PasswordProtection.UnprotectConnectionString(ConfigString(values(i, 9)))
                                ' The query-table state is read before any assignment, so every
                                ' branch below uses the state the table had when loading started.
                                Dim wasQueryTable As Boolean = item.HasDatabaseQueryTable
                                ' Query settings are applied when the table has a database query
                                ' table or when a stored connection string exists. A table with
                                ' neither keeps its current query settings.
                                If wasQueryTable OrElse Not String.IsNullOrEmpty(connectionString) Then
                                    .ObjectType.TypeName = ConfigString(values(i, 5))
                                    .QueryList = ConfigString(values(i, 2))
                                    .QueryLocked = CBool(values(i, 3))
                                    .InsertProcedure = ConfigString(values(i, 6))
                                    .UpdateProcedure = ConfigString(values(i, 7))
                                    .DeleteProcedure = ConfigString(values(i, 8))
                                    .EditProcedureType = ConfigString(values(i, 12))
                                    .InsertProcedureType.TypeName = ConfigString(values(i, 19))
                                    .UpdateProcedureType.TypeName = ConfigString(values(i, 20))
                                    .DeleteProcedureType.TypeName = ConfigString(values(i, 21))

                                    ' An empty insert procedure type beside a non-empty insert
                                    ' procedure starts the derivation of all three types from
                                    ' EditProcedureType. The update and delete types are set only
                                    ' when their procedure text is non-empty.
                                    If .InsertProcedureType.IsEmpty AndAlso Not String.IsNullOrEmpty(.InsertProcedure) Then
                                        ' this is the case for the older saved workbooks
                                        .InsertProcedureType.TypeName = .EditProcedureType

                                        If Not String.IsNullOrEmpty(.UpdateProcedure) Then
                                            ' at update there is at least a dummy statement
                                            .UpdateProcedureType.TypeName = .EditProcedureType
                                        End If

                                        If Not String.IsNullOrEmpty(.DeleteProcedure) Then
                                            ' at delete there is at least a dummy statement
                                            .DeleteProcedureType.TypeName = .EditProcedureType
                                        End If

                                        ' A derived type that names a database routine, but whose
                                        ' text DbSqlParser recognises as SQL code, is relabelled
                                        ' "CODE". The same check runs for update and delete.
                                        If .InsertProcedureType.IsDbRoutine AndAlso DbSqlParser.IsSqlCode(.InsertProcedure) Then
                                            .InsertProcedureType.TypeName = "CODE"
                                        End If

                                        If .UpdateProcedureType.IsDbRoutine AndAlso DbSqlParser.IsSqlCode(.UpdateProcedure) Then
                                            .UpdateProcedureType.TypeName = "CODE"
                                        End If

                                        If .DeleteProcedureType.IsDbRoutine AndAlso DbSqlParser.IsSqlCode(.DeleteProcedure) Then
                                            .DeleteProcedureType.TypeName = "CODE"
                                        End If
                                    End If
                                End If

                                ' Merge settings, the save-as file name and the selection list
                                ' formulas are loaded for every matched row, whichever connection
                                ' branch ran above.
                                .MergeConnectionString = PasswordProtection.UnprotectConnectionString(ConfigString(values(i, 14)))
                                .MergeObjectSchema = ConfigString(values(i, 15))
                                .MergeObjectName = ConfigString(values(i, 16))
                                .MergeObjectTypeName = ConfigString(values(i, 17))
                                .SaveAsFileName = ConfigString(values(i, 18))
                                .SelectionListFormulasAsString = ConfigString(values(i, 22))

                                ' For a table without a query table, the connection string, object
                                ' code, query object, command text and auth data all come from the
                                ' stored row, and NotUseQueryTable is set.
                                If Not wasQueryTable Then
                                    .NotUseQueryTable = True
                                    .Connection.ExcelConnectionString = connectionString
                                    .ObjectCode = ConfigString(values(i, 13))
                                    .QueryObject = ConfigString(values(i, 4))
                                    .CommandText = ConfigString(values(i, 10))
                                    .AuthData = ConfigString(values(i, 11))

                                ' For a query table holding database code or custom code,
                                ' ObjectCode and QueryObject are reloaded. The CommandText
                                ' captured beforehand is then written back, so it is the value
                                ' that stays after the two assignments.
                                ElseIf .ObjectType.IsDbCode OrElse .ObjectType.IsDbCustomCode Then
                                    Dim cmdText As String = .CommandText
                                    .ObjectCode = ConfigString(values(i, 13))
                                    .QueryObject = ConfigString(values(i, 4))
                                    .CommandText = cmdText
                                End If

                                ' UpdateIsEditable runs only when both a connection string and a
                                ' command text are present after loading.
                                If Not String.IsNullOrEmpty(.Connection.ExcelConnectionString) And _
                                                                    Not String.IsNullOrEmpty(.CommandText) Then
                                    item.UpdateIsEditable()
                                End If
                            End With
                        End If
                    End If
                Next i
            End If
        End Sub

        '''
        ''' Save the task parts
        '''
        Friend Shared Sub SaveTaskParts(ByVal wb As Excel.Workbook, _
                                        ByVal list As IDictionary(Of String, TaskPartInfo))
            Dim key As String = TaskPartsKey()

            If Not AddInGlobal.AddInEnabled(wb) Then
                ' the addin removes the options at disable
            Else
                ' Fourteen columns per task part; the order of the dictionary values decides the
                ' row order.
                Dim data(list.Count - 1, 13) As Object

                Dim i As Integer = 0
                For Each item As TaskPartInfo In list.Values
                    With item
                        ' HasChanges is cleared on every part as it is copied into the array.
                        .HasChanges = False

                        data(i, 0) = .ListObjectName
                        data(i, 1) = .Name
                        data(i, 2) = .Caption
                        data(i, 3) = .Closed
                        data(i, 4) = .Order
                        data(i, 5) = .DockPosition
                        data(i, 6) = .DockedWidth
                        data(i, 7) = .DockedHeight
                        data(i, 8) = .Left
                        data(i, 9) = .Top
                        data(i, 10) = .Width
                        data(i, 11) = .Height
                        data(i, 12) = .ControlWidth
                        data(i, 13) = .ControlHeight
                    End With

                    i += 1
                Next item

                ' i equals list.Count here, so every task part is saved.
                WorkbookAsDB.SaveArray(wb, "SaveToDB_Data", key, data, i)
            End If
        End Sub

        '''
        ''' Load the task parts
        '''
        Friend Shared Sub LoadTaskParts(ByVal wb As Excel.Workbook, _
                                        ByVal list As IDictionary(Of String, TaskPartInfo))
            Dim key As String = TaskPartsKey()

            If Not AddInGlobal.AddInEnabled(wb) Then
                ' the addin removes the options at disable
            Else
                ' Fourteen columns are requested, and saved column c is read as c + 1.
                Dim values(,) As Object = WorkbookAsDB.LoadArray(wb, "SaveToDB_Data", key, 14)

                If values IsNot Nothing Then
                    For i As Integer = 1 To values.GetUpperBound(0)
                        Dim item As New TaskPartInfo
                        ' A row that fails conversion is dropped as a whole, because the
                        ' dictionary is written only after every property is set. The remaining
                        ' rows still load.
                        Try
                            item.Loaded = True
                            item.ListObjectName = ConfigString(values(i, 1))
                            item.Name = ConfigString(values(i, 2))
                            item.Caption = ConfigString(values(i, 3))
                            item.Closed = CBool(values(i, 4))
                            item.Order = CInt(values(i, 5))
                            ' The stored integer is cast to the Office docking position enum
                            ' before assignment.
                            item.DockPosition = CType(CInt(values(i, 6)), MsoCTPDockPosition)
                            item.DockedWidth = CInt(values(i, 7))
                            item.DockedHeight = CInt(values(i, 8))
                            item.Left = CInt(values(i, 9))
                            item.Top = CInt(values(i, 10))
                            item.Width = CInt(values(i, 11))
                            item.Height = CInt(values(i, 12))
                            item.ControlWidth = CInt(values(i, 13))
                            item.ControlHeight = CInt(values(i, 14))

                            ' Entries are stored by item.ID. A loaded row therefore replaces any
                            ' part already under that ID, and a later row with the same ID
                            ' replaces an earlier one.
                            list(item.ID) = item
                        Catch ex As ArgumentException
                            ' thrown by setting Dockedxxx with an erroneous Docked value
                        Catch ex As InvalidCastException
                            ' thrown by CInt, CBool, or parsing the enums
                        End Try
                    Next i
                End If
            End If
        End Sub

        '''
        ''' Save the columns in the table
        '''
        Friend Shared Sub SaveTableColumns(ByVal wb As Excel.Workbook, _
                                           ByVal list As IList(Of DataGridViewColumnInfo))
            Dim key As String = TableColumnsKey()

            If Not AddInGlobal.AddInEnabled(wb) Then
                ' the addin removes the options at disable
            Else
                ' Six columns per grid column; the rows follow the list order.
                Dim data(list.Count - 1, 5) As Object

                Dim i As Integer = 0
                For Each item As DataGridViewColumnInfo In list
                    With item
                        data(i, 0) = .ListObjectName
                        data(i, 1) = .Name
                        data(i, 2) = .ColumnName
                        data(i, 3) = .ColumnWidth
                        data(i, 4) = .Format
                        data(i, 5) = .Alignment

                        ' i ends at list.Count, so every entry is saved.
                        i += 1
                    End With
                Next item

                WorkbookAsDB.SaveArray(wb, "SaveToDB_Data", key, data, i)
            End If
        End Sub

        '''
        ''' Load the columns in the table
        '''
        Friend Shared Sub LoadTableColumns(ByVal wb As Excel.Workbook, _
                                           ByVal list As IList(Of DataGridViewColumnInfo))
            Dim key As String = TableColumnsKey()

            If Not AddInGlobal.AddInEnabled(wb) Then
                ' the addin removes the options at disable
            Else
                ' Six columns are requested, and saved column c is read as c + 1.
                Dim values(,) As Object = WorkbookAsDB.LoadArray(wb, "SaveToDB_Data", key, 6)

                If values IsNot Nothing Then
                    For i As Integer = 1 To values.GetUpperBound(0)
                        Dim item As New DataGridViewColumnInfo
                        Try
                            With item
                                .ListObjectName = ConfigString(values(i, 1))
                                .Name = ConfigString(values(i, 2))
                                .ColumnName = ConfigString(values(i, 3))
                                .ColumnWidth = CInt(values(i, 4))
                                .Format = ConfigString(values(i, 5))
                                ' The stored integer is cast back to the grid alignment enum.
                                .Alignment = CType(CInt(values(i, 6)), System.Windows.Forms.DataGridViewContentAlignment)
                            End With

                            ' An item is added only after every property converts. A row whose
                            ' width or alignment fails is skipped silently and loading continues.
                            list.Add(item)
                        Catch ex As ArgumentException
                        Catch ex As InvalidCastException
                        End Try
                    Next i
                End If
            End If
        End Sub

        '''
        ''' Save the column translations of the fields versus the headers
        '''
        Friend Shared Sub SaveHeaderTranslations(ByVal sd As DbListObject)
            Dim key As String = ColumnTranslationKey(sd.ObjectSaveKey, sd.Worksheet.Name)

            If Not AddInGlobal.AddInEnabled(sd.Workbook) Then
                ' the addin removes the options at disable
                Return
            End If

            ' Row 0 holds the marker "QueryObject" and the current query object, which
            ' LoadHeaderTranslations checks. Translations follow from row 1, with the header text
            ' in column 0 and the field name in column 1. Only the first i of the Fields.Count + 2
            ' rows are saved.
            Dim data(sd.Fields.Count + 1, 1) As Object
            Dim i As Integer = 0
            data(i, 0) = "QueryObject"
            data(i, 1) = sd.QueryObject
            i += 1
            For Each item As KeyValuePair(Of String, String) In sd.HeaderTranslations
                data(i, 0) = item.Value
                data(i, 1) = item.Key
                i += 1
            Next item

            ' i > 1 means at least one translation was added; with only the marker row, the stored
            ' entry is cleared instead. Example: two translations give i = 3 and three saved rows.
            If i > 1 Then
                WorkbookAsDB.SaveArray(sd.Workbook, "SaveToDB_Data", key, data, i)
            Else
                WorkbookAsDB.ClearData(sd.Workbook, "SaveToDB_Data", key)
            End If
        End Sub

        '''
        ''' Load the column translations of the fields versus the headers
        '''
        Friend Shared Sub LoadHeaderTranslations(ByVal sd As DbListObject)
            Dim key As String = ColumnTranslationKey(sd.ObjectSaveKey, sd.Worksheet.Name)

            If Not AddInGlobal.AddInEnabled(sd.Workbook) Then
                ' the addin removes the options at disable
                Return
            End If

            ' Two columns are requested: the header text comes back in column 1 and the field name
            ' in column 2.
            Dim values(,) As Object = WorkbookAsDB.LoadArray(sd.Workbook, "SaveToDB_Data", key, 2)

            If values IsNot Nothing Then
                ' values(1, 2) is the query object saved in row 0. Translations are applied only
                ' when it equals the table's current query object; otherwise they are ignored.
                If sd.QueryObject = ConfigString(values(1, 2)) Then
                    ' sanity check if the object is unchanged
                    For i As Integer = 2 To values.GetUpperBound(0)
                        ' Rows start at 2 to skip the marker row. Each entry is set by field name,
                        ' replacing any existing translation for that field.
                        sd.HeaderTranslations(ConfigString(values(i, 2))) = _
                            ConfigString(values(i, 1))
                    Next i
                End If
            End If
        End Sub

        '''
        ''' Save the fixed fields
        ''' 
        Friend Shared Sub SaveFixedFields(ByVal connectionInfo As DbConnectedObjectInfo, _
                                          ByVal sourceColumns As ISet(Of String), _
                                          ByVal formulaColumns As ISet(Of String))
            ' The same key that SaveFields writes and LoadFields reads, so the fixed list is the
            ' one LoadFields returns afterwards.
            Dim key As String = FieldsKey(connectionInfo.Connection, _
                                          connectionInfo.ObjectSchema, _
                                          connectionInfo.ObjectName)
            If Not AddInGlobal.AddInEnabled(connectionInfo.Workbook) Then
                ' the addin removes the options at disable
                Return
            End If

            ' ProcedureFieldsFixed is set on the object before the field list is written.
            connectionInfo.ProcedureFieldsFixed = True

            ' There is room for every field plus every formula column, but only the first i rows
            ' are saved, so unused rows are dropped.
            Dim data(connectionInfo.Fields.Count + formulaColumns.Count - 1, 20) As String

            Dim i As Integer = 0
            ' Case-insensitive set of the names already written, used to avoid writing a formula
            ' column twice.
            Dim fieldsSaved As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For j As Integer = 0 To connectionInfo.Fields.Count - 1
                Dim field As DbFieldInfo = connectionInfo.Fields(j)
                ' Only fields named in sourceColumns are stored, in Fields order. Each is flagged
                ' as a formula column when formulaColumns contains its name.
                If sourceColumns.Contains(field.Name) Then
                    fieldsSaved.Add(field.Name)

                    SetFieldRow(data, i, field, formulaColumns.Contains(field.Name))
                    i += 1
                End If
            Next j

            ' formula columns that are not listed in Fields 
            ' (but in this case existing object columns being redefined as formula columns)
            ' are added to the end of the list
            For Each column As String In formulaColumns
                ' Example: Fields A, B and C, sourceColumns {A, C} and formulaColumns {C, X} give
                ' rows A (not formula), C (formula) and X (formula). X holds only its name and the
                ' formula flag, and i ends at 3.
                If Not fieldsSaved.Contains(column) Then
                    fieldsSaved.Add(column)

                    data(i, 3) = column
                    data(i, 19) = True.ToString
                    i += 1
                End If
            Next column

            WorkbookAsDB.SaveArray(connectionInfo.Workbook, "SaveToDB_Data", key, data, i)
        End Sub

        '''
        ''' Save the fields, as loaded from the database
        ''' 
        Friend Shared Sub SaveFields(ByVal wb As Excel.Workbook, _
                                     ByVal connection As DbObjectConnection, _
                                     ByVal schema As String, _
                                     ByVal name As String, _
                                     ByVal list As IList(Of DbFieldInfo))
            Dim key As String = FieldsKey(connection, schema, name)

            If Not AddInGlobal.AddInEnabled(wb) Then
                ' the addin removes the options at disable
                Return
            End If

            ' One row per field with 21 columns; columns 0 to 2 stay empty. The formula flag comes
            ' from the field itself, and with no row count every field is saved.
            Dim data(list.Count - 1, 20) As String
            For i As Integer = 0 To list.Count - 1
                SetFieldRow(data, i, list(i), list(i).IsFormulaColumn)
            Next i

            WorkbookAsDB.SaveArray(wb, "SaveToDB_Data", key, data)
        End Sub

        '''
        ''' Fills row i of the fields array in the layout LoadFields reads
        ''' 
        Private Shared Sub SetFieldRow(ByVal data(,) As String, _
                                       ByVal i As Integer, _
                                       ByVal field As DbFieldInfo, _
                                       ByVal isFormulaColumn As Boolean)
            ' note the 0 and 1 are not used but deliberately left out to make config string conversion easier
            data(i, 3) = field.Name
            ' Each value here is read back by LoadFields from the next index up: the name saved at
            ' 3 is read from 4, and the value query code saved at 20 is read from 21.
            data(i, 4) = field.OrdinalPosition
            data(i, 5) = field.ColumnDefault
            data(i, 6) = field.IsNullable
            data(i, 7) = field.IsIdentity
            data(i, 8) = field.IsComputed
            data(i, 9) = field.DataType
            data(i, 10) = field.MaxLength
            data(i, 11) = field.Precision
            data(i, 12) = field.Scale
            data(i, 13) = field.IsPrimaryKey
            ' Translated texts pass through ConfigStringToStorageValue so that a leading
            ' apostrophe survives. The name is taken from _TranslatedName.
            data(i, 14) = ConfigStringToStorageValue(field._TranslatedName)
            data(i, 15) = ConfigStringToStorageValue(field.TranslatedDescription)
            data(i, 16) = field.ValueQuerySchema
            data(i, 17) = field.ValueQueryName
            data(i, 18) = field.ValueQueryType.TypeName
            ' The flag is stored as "True"/"False" text, which LoadFields converts back with
            ' CBool.
            data(i, 19) = isFormulaColumn.ToString
            data(i, 20) = field.ValueQueryCode
        End Sub

        '''
        ''' Load the fields
        ''' 
        Friend Shared Sub LoadFields(ByVal wb As Excel.Workbook, _
                                     ByVal connection As DbObjectConnection, _
                                     ByVal schema As String, _
                                     ByVal name As String, _
                                     ByVal list As IList(Of DbFieldInfo))
            Dim key As String = FieldsKey(connection, schema, name)

            If Not AddInGlobal.AddInEnabled(wb) Then
                ' the addin removes the options at disable
                Return
            End If

            ' The list is emptied before loading, so the caller gets an empty list when no entry
            ' is stored. When the add-in is disabled, the list is left as it was.
            list.Clear()
            ' Twenty-one columns are requested, and saved column c is read as c + 1.
            Dim values(,) As Object = WorkbookAsDB.LoadArray(wb, "SaveToDB_Data", key, 21)

            If values IsNot Nothing Then
                For i As Integer = 1 To values.GetUpperBound(0)
                    Dim item As New DbFieldInfo
                    item.Name = ConfigString(values(i, 4))
                    item.OrdinalPosition = ConfigString(values(i, 5))
                    item.ColumnDefault = ConfigString(values(i, 6))
                    item.IsNullable = ConfigString(values(i, 7))
                    item.IsIdentity = ConfigString(values(i, 8))
                    item.IsComputed = ConfigString(values(i, 9))
                    item.DataType = ConfigString(values(i, 10))
                    item.MaxLength = ConfigString(values(i, 11))
                    item.Precision = ConfigString(values(i, 12))
                    item.Scale = ConfigString(values(i, 13))
                    item.IsPrimaryKey = ConfigString(values(i, 14))
                    item.TranslatedName = ConfigString(values(i, 15))
                    item.TranslatedDescription = ConfigString(values(i, 16))
                    With item
                        .ValueQueryType.TypeName = ConfigString(values(i, 19))
                        .ValueQueryCode = ConfigString(values(i, 21))
                        .ValueQuerySchema = ConfigString(values(i, 17))
                        .ValueQueryName = ConfigString(values(i, 18))
                        ' CBool parses the "True"/"False" text written by SetFieldRow.
                        .IsFormulaColumn = CBool(values(i, 20))
                    End With

                    list.Add(item)
                Next i
            End If
        End Sub

        '''
        ''' Save the parameters
        ''' 
        Friend Shared Sub SaveParameters(ByVal wb As Excel.Workbook, _
                                         ByVal connection As DbObjectConnection, _
                                         ByVal schema As String, _
                                         ByVal name As String, _
                                         ByVal list As IList(Of DbParameterInfo))
            Dim key As String = ParametersKey(connection, schema, name)

            If Not AddInGlobal.AddInEnabled(wb) Then
                ' the addin removes the options at disable
            Else
                ' Sixteen columns; columns 0 to 2 stay empty and the parameter data starts at
                ' column 3.
                Dim data(list.Count - 1, 15) As String

                For i As Integer = 0 To list.Count - 1
                    Dim item As DbParameterInfo = list(i)

                    data(i, 3) = item.OrdinalPosition
                    data(i, 4) = item.ParameterMode
                    ' The name is read from _Name when saving and assigned through Name when
                    ' loading.
                    data(i, 5) = item._Name
                    data(i, 6) = item.DataType
                    data(i, 7) = item.MaxLength
                    data(i, 8) = item.Precision
                    data(i, 9) = item.Scale
                    data(i, 10) = ConfigStringToStorageValue(item.TranslatedName)
                    data(i, 11) = ConfigStringToStorageValue(item.TranslatedDescription)
                    data(i, 12) = item.ValueQuerySchema
                    data(i, 13) = item.ValueQueryName
                    data(i, 14) = item.ValueQueryType.TypeName
                    data(i, 15) = item.ValueQueryCode
                Next i

                WorkbookAsDB.SaveArray(wb, "SaveToDB_Data", key, data)
            End If
        End Sub

        '''
        ''' Load the parameters
        ''' 
        Friend Shared Sub LoadParameters(ByVal wb As Excel.Workbook, _
                                         ByVal connection As DbObjectConnection, _
                                         ByVal schema As String, _
                                         ByVal name As String, _
                                         ByVal list As IList(Of DbParameterInfo))
            Dim key As String = ParametersKey(connection, schema, name)

            ' The list is cleared before the add-in check, so a disabled add-in still leaves the
            ' caller with an empty list.
            list.Clear()

            If Not AddInGlobal.AddInEnabled(wb) Then
                ' the addin removes the options at disable
            Else
                ' Sixteen columns are requested, and saved column c is read as c + 1. For example,
                ' the ordinal position saved at 3 is read from 4.
                Dim values(,) As Object = WorkbookAsDB.LoadArray(wb, "SaveToDB_Data", key, 16)

                If values IsNot Nothing Then
                    For i As Integer = 1 To values.GetUpperBound(0)
                        Dim item As New DbParameterInfo
                        item.OrdinalPosition = ConfigString(values(i, 4))
                        item.ParameterMode = ConfigString(values(i, 5))
                        item.Name = ConfigString(values(i, 6))
                        item.DataType = ConfigString(values(i, 7))
                        item.MaxLength = ConfigString(values(i, 8))
                        item.Precision = ConfigString(values(i, 9))
                        item.Scale = ConfigString(values(i, 10))
                        item.TranslatedName = ConfigString(values(i, 11))
                        item.TranslatedDescription = ConfigString(values(i, 12))
                        With item
                            .ValueQueryType.TypeName = ConfigString(values(i, 15))
                            .ValueQueryCode = ConfigString(values(i, 16))
                            .ValueQuerySchema = ConfigString(values(i, 13))
                            .ValueQueryName = ConfigString(values(i, 14))
                        End With

                        list.Add(item)
                    Next i
                End If
            End If
        End Sub

        '''
        ''' checks if there are values stored for the given object/field
        ''' 
        Friend Shared Function HasValues(ByVal connectionInfo As DbConnectedObjectInfo, _
                                         ByVal fieldInfo As DbFieldBaseInfo) As Boolean
            ' The key depends on the field's current ValueQueryContext, so values saved under a
            ' different context are not seen.
            Dim key As String = ValuesKey(connectionInfo.Connection, _
                                          connectionInfo.ObjectSaveKey, _
                                          fieldInfo.Name, _
                                          fieldInfo.ValueQueryContext)

            ' With the add-in disabled, Nothing is returned, which becomes False for the Boolean
            ' result.
            If Not AddInGlobal.AddInEnabled(connectionInfo.Workbook) Then
                ' the addin removes the options at disable
                Return Nothing
            Else
                Return WorkbookAsDB.HasData(connectionInfo.Workbook, "SaveToDB_Data", key)
            End If
        End Function

        '''
        ''' clears any values stored for the given object/field
        ''' 
        Friend Shared Sub ClearValues(ByVal connectionInfo As DbConnectedObjectInfo, _
                                      ByVal fieldInfo As DbFieldBaseInfo)
            Dim key As String = ValuesKey(connectionInfo.Connection, _
                                          connectionInfo.ObjectSaveKey, _
                                          fieldInfo.Name, _
                                          fieldInfo.ValueQueryContext)

            If Not AddInGlobal.AddInEnabled(connectionInfo.Workbook) Then
                ' the addin removes the options at disable
                Return
            End If

            ' The recorded context is reset together with the stored data, so a following
            ' SaveValues does not clear the entry again.
            fieldInfo.SavedValueQueryContext = Nothing
            WorkbookAsDB.ClearData(connectionInfo.Workbook, "SaveToDB_Data", key)
        End Sub

        '''
        ''' Saves the given values
        ''' 
        Friend Shared Sub SaveValues(ByVal connectionInfo As DbConnectedObjectInfo, _
                                     ByVal fieldInfo As DbFieldBaseInfo, _
                                     ByVal defaultValue As Object, _
                                     ByVal list As IList(Of KeyValuePair(Of String, Object)))
            Dim key As String = ValuesKey(connectionInfo.Connection, _
                                          connectionInfo.ObjectSaveKey, _
                                          fieldInfo.Name, _
                                          fieldInfo.ValueQueryContext)


            If Not AddInGlobal.AddInEnabled(connectionInfo.Workbook) Then
                ' the addin removes the options at disable
                Return
            End If

            ' first clean rightly if needed
            If Not String.IsNullOrEmpty(fieldInfo.SavedValueQueryContext) Then
                ' When an earlier save or load recorded a context, the entry under the current key
                ' is cleared before new data is written.
                WorkbookAsDB.ClearData(connectionInfo.Workbook, _
                                       "SaveToDB_Data", _
                                       key)
            End If
            ' Records the context the values are now stored with; LoadValues records it the same
            ' way.
            fieldInfo.SavedValueQueryContext = fieldInfo.ValueQueryContext

            ' list.Count + 1 rows: row 0 holds the default value and each following row holds one
            ' value, with its name in column 1 only when the field has value names.
            Dim data(list.Count, 1) As Object
            ' Values pass through ExcelValueToStorageValue so that strings stay text in the cells.
            data(0, 0) = ExcelValueToStorageValue(defaultValue)
            If fieldInfo.HasValueNames Then
                For i As Integer = 0 To list.Count - 1
                    data(i + 1, 0) = ExcelValueToStorageValue(list(i).Value)
                    data(i + 1, 1) = ExcelValueToStorageValue(list(i).Key)
                Next i
            Else
                ' Without value names, column 1 stays empty, and LoadValues later builds a display
                ' name from each value.
                For i As Integer = 0 To list.Count - 1
                    data(i + 1, 0) = ExcelValueToStorageValue(list(i).Value)
                Next i
            End If

            WorkbookAsDB.SaveArray(connectionInfo.Workbook, _
                                   "SaveToDB_Data", _
                                   key, _
                                   data)
        End Sub

        '''
        ''' Loads the given values
        ''' 
        Friend Shared Sub LoadValues(ByVal connectionInfo As DbConnectedObjectInfo, _
                                     ByVal fieldInfo As DbFieldBaseInfo, _
                                     ByRef defaultValue As Object, _
                                     ByVal list As IList(Of KeyValuePair(Of String, Object)))
            Dim key As String = ValuesKey(connectionInfo.Connection, _
                                          connectionInfo.ObjectSaveKey, _
                                          fieldInfo.Name, _
                                          fieldInfo.ValueQueryContext)

            If Not AddInGlobal.AddInEnabled(connectionInfo.Workbook) Then
                ' the addin removes the options at disable
                Return
            End If

            ' Reset before loading; it becomes True only if a stored row carries a name.
            fieldInfo.HasValueNames = False

            ' Two columns are requested: the value in column 1 and the name in column 2.
            Dim values(,) As Object = WorkbookAsDB.LoadArray(connectionInfo.Workbook, _
                                                             "SaveToDB_Data", _
                                                             key, _
                                                             2)

            If values IsNot Nothing Then
                ' Recording the context lets a later SaveValues clear this entry before it writes.
                fieldInfo.SavedValueQueryContext = fieldInfo.ValueQueryContext
                ' For date fields, values that come back as Double are turned into DateTime by
                ' FixDateValue.
                Dim isDateValue As Boolean = fieldInfo.IsExcelDateType

                ' fixes problem after version compatibility conversion error during save
                If values.GetUpperBound(0) > 0 Then
                    ' Row 1 holds the default value. It is assigned only when the array has at
                    ' least one row, so otherwise the ByRef defaultValue keeps its incoming value.
                    defaultValue = If(isDateValue, FixDateValue(values(1, 1)), values(1, 1))
                End If

                ' Value rows start at 2, after the default row.
                For i As Integer = 2 To values.GetUpperBound(0)
                    Dim value As Object = If(isDateValue, FixDateValue(values(i, 1)), values(i, 1))

                    ' A row without a stored name gets a display name built from its value by
                    ' DbSqlHelper.ExcelValueToRibbonValue.
                    Dim name As String = ConfigString(values(i, 2))
                    If Not name Is Nothing Then
                        fieldInfo.HasValueNames = True
                    Else
                        name = DbSqlHelper.ExcelValueToRibbonValue(value)
                    End If

                    ' Pairs are appended to list, which is not cleared first.
                    list.Add(New KeyValuePair(Of String, Object)(name, value))
                Next i
            End If
        End Sub

        '''
        ''' fixes bug in saveing excel date values into the workbook,
        ''' this has been fixed now
        '''
        Private Shared Function FixDateValue(ByVal value As Object) As Object
            ' Nothing passes through unchanged.
            If value Is Nothing Then
                Return value
            End If

            ' Only a Double is treated as an OLE Automation date serial and converted with
            ' DateTime.FromOADate. Any other type, including a DateTime, is returned as it is.
            If value.GetType.ToString = "System.Double" Then
                Return DateTime.FromOADate(CDbl(value))
            Else
                Return value
            End If
        End Function

        '''
        ''' Deletes the handlers
        ''' 
        Friend Shared Sub ClearHandlers(ByVal connectionInfo As DbConnectedObjectInfo)
            Dim key As String = HandlersKey(connectionInfo.Connection, _
                                            connectionInfo.ObjectSaveKey)

            If Not AddInGlobal.AddInEnabled(connectionInfo.Workbook) Then
                ' the addin removes the options at disable
                Return
            End If

            ' Clears the whole handler entry of the object under its current connection key.
            WorkbookAsDB.ClearData(connectionInfo.Workbook, "SaveToDB_Data", key)
        End Sub

        '''
        ''' Save the handlers
        ''' 
        Friend Shared Sub SaveHandlers(ByVal connectionInfo As DbConnectedObjectInfo)
            Dim key As String = HandlersKey(connectionInfo.Connection, _
                                            connectionInfo.ObjectSaveKey)

            If Not AddInGlobal.AddInEnabled(connectionInfo.Workbook) Then
                ' the addin removes the options at disable
                Return
            End If

            Dim list As IList(Of DbHandlerInfo) = connectionInfo.Handlers
            ' Fourteen columns per handler, with the rows in the order of connectionInfo.Handlers.
            Dim data(list.Count - 1, 13) As String

            For i As Integer = 0 To list.Count - 1
                Dim item As DbHandlerInfo = list(i)

                ' Column 0 holds the connection's database on every row; LoadHandlers starts
                ' reading at column 2 and does not read it back.
                data(i, 0) = connectionInfo.Connection.Database  ' needed for future compatibility
                data(i, 1) = item.ObjectSchema
                data(i, 2) = item.ObjectName
                data(i, 3) = item.ColumnName
                data(i, 4) = item.EventName
                data(i, 5) = ConfigStringToStorageValue(item.HandlerQueryObject)
                data(i, 6) = item.TargetSheet
                data(i, 7) = item.TranslatedHandlerName
                data(i, 8) = item.TranslatedHandlerDescription
                data(i, 9) = item.HandlerType.TypeName
                data(i, 10) = item.MenuOrder
                ' Non-empty EditParameters get an apostrophe prefix so the cell keeps them as
                ' text; empty values are stored as Nothing.
                data(i, 11) = If(String.IsNullOrEmpty(item.EditParameters), _
                                 Nothing, _
                                 "'" & item.EditParameters)
                data(i, 12) = item.TranslatedHandlerComment
                ' Handler code, like the handler query object, passes through
                ' ConfigStringToStorageValue to keep a leading apostrophe.
                data(i, 13) = ConfigStringToStorageValue(item.HandlerCode)
            Next i

            WorkbookAsDB.SaveArray(connectionInfo.Workbook, "SaveToDB_Data", key, data)
        End Sub

        '''
        ''' Loads the given handlers
        ''' 
        Friend Shared Sub LoadHandlers(ByVal connectionInfo As DbConnectedObjectInfo)
            Dim key As String = HandlersKey(connectionInfo.Connection, _
                                            connectionInfo.ObjectSaveKey)

            If Not AddInGlobal.AddInEnabled(connectionInfo.Workbook) Then
                ' the addin removes the options at disable
                Return
            End If

            ' Fourteen columns are requested, and saved column c is read as c + 1. For example,
            ' the handler code saved at 13 is read from 14.
            Dim values(,) As Object = WorkbookAsDB.LoadArray(connectionInfo.Workbook, _
                                                             "SaveToDB_Data", _
                                                             key, _
                                                             14)

            If values IsNot Nothing Then
                ' Loaded handlers are appended to connectionInfo.Handlers without clearing it
                ' first.
                Dim list As IList(Of DbHandlerInfo) = connectionInfo.Handlers
                For i As Integer = 1 To values.GetUpperBound(0)
                    Dim item As New DbHandlerInfo
                    With item
                        ' Each loaded handler is linked back to the connection info it was loaded
                        ' for.
                        .ConnectionInfo = connectionInfo
                        .ObjectSchema = ConfigString(values(i, 2))
                        .ObjectName = ConfigString(values(i, 3))
                        .ColumnName = ConfigString(values(i, 4))
                        .EventName = ConfigString(values(i, 5))
                        .HandlerCode = ConfigString(values(i, 14))
                        .HandlerQueryObject = ConfigString(values(i, 6))
                        .HandlerType.TypeName = ConfigString(values(i, 10))
                        .TargetSheet = ConfigString(values(i, 7))
                        .TranslatedHandlerName = ConfigString(values(i, 8))
                        .TranslatedHandlerDescription = ConfigString(values(i, 9))
                        .MenuOrder = ConfigString(values(i, 11))
                        .EditParameters = ConfigString(values(i, 12))
                        .TranslatedHandlerComment = ConfigString(values(i, 13))
                    End With

                    list.Add(item)
                Next i
            End If
        End Sub

        '''
        ''' converts Excel value to the value to save in workbook values
        '''
        Friend Shared Function ExcelValueToStorageValue(ByVal value As Object) As Object
            ' we need to specify that string values are strings, as numbers are saved
            ' most convenient and corrected by adding a quotes char (') in front of them
            If value IsNot Nothing AndAlso _
                TypeOf value Is String AndAlso _
                Not CStr(value).StartsWith("'", StringComparison.Ordinal) Then

                ' Example: "123" is stored as "'123" and stays text in the cell. A string that
                ' already starts with an apostrophe is returned unchanged, as are numbers, dates,
                ' Booleans and Nothing.
                Return "'" & CStr(value)
            Else
                Return value
            End If
        End Function

        '''
        ''' returns the configured string value
        ''' 
        Private Shared Function ConfigString(ByVal value As Object) As String
            ' Cell values that are not strings, such as numbers or Booleans, become their ToString
            ' text. Nothing stays Nothing, so absent cells load as Nothing rather than as empty
            ' strings.
            If value Is Nothing Then
                Return Nothing
            Else
                Return value.ToString
            End If
        End Function

        ''' <summary>
        ''' Only a string that already starts with an apostrophe gets an extra one: "'abc" becomes
        ''' "''abc". Excel drops a single leading apostrophe as a text prefix, so the stored value
        ''' reads back as "'abc". Empty strings, Nothing and other strings pass unchanged.
        ''' </summary>
        Private Shared Function ConfigStringToStorageValue(ByVal value As String) As String
            If String.IsNullOrEmpty(value) Then
                Return value
            ElseIf value.StartsWith("'", StringComparison.Ordinal) Then
                Return "'" & value
            Else
                Return value
            End If
        End Function
    End Class
End Namespace
