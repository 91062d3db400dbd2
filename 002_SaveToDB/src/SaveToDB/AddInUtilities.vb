' Lets COM callers such as VBA macros drive the add-in's table features: inserting query-connected
' tables, saving and reloading them, changing connection, query and parameter settings, moving a
' table cursor, and managing helper sheets. Each public member first resolves its target, which is
' an explicit ListObject, PivotTable, sheet or workbook, or else the active one. It then hands the
' work to shared add-in objects such as DbListObjects, DbDataTable, DbLoader and ExcelApp.DbApp,
' and refreshes the ribbon after a change succeeds. Results travel two ways: the return value
' (False or Nothing on failure) and the instance field _LastResultMessage, which most calls
' overwrite with "ok" or a localized error text. Property setters cannot return a status, so they
' report only through that message, and a caller must read LastResultMessage right after the call
' it cares about.
Imports System.Windows.Forms
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Galtario.Core
Imports Galtario.ExcelCore
Imports Galtario.Data
Imports Microsoft.Office.Interop

Namespace SaveToDB
    ''' <summary>
    ''' The fixed GUID gives the class a stable COM identity, and ClassInterfaceType.None means COM
    ''' clients get no generated class interface and work through IAddInUtilities. Public members
    ''' without an Implements clause, such as SaveSQL and ExcelConnectionString, are not part of
    ''' that interface.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True)>
    <System.Runtime.InteropServices.Guid("CF0170F1-310E-421F-87DF-C177753EEDD6")>
    <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
    Public Class AddInUtilities
        Implements IAddInUtilities

        ''' <summary>
        ''' Stored after every successful call. The cursor methods also pass it to LastBadResult, so
        ''' that they return False without an error text.
        ''' </summary>
        Private Const ResultOk As String = "ok"

        'Resources
        Private Const ActiveWorkbookIsNothing As String = "ActiveWorkbook is Nothing"
        ''' <summary>
        ''' Each constant is a lookup key passed to LocalizationManager.GetString, which supplies
        ''' the text the caller sees. Keys containing {0} are called with a value to insert, such as
        ''' a provider, field or parameter name.
        ''' </summary>
        Private Const ActiveSheetIsNothing As String = "ActiveSheet is Nothing"
        Private Const ActiveSheetIsNotWorksheet As String = "ActiveSheet is not Worksheet"
        Private Const ListObjectNotFound As String = "ListObject not found"
        Private Const PivotTableIsNothing As String = "PivotTable is Nothing"
        Private Const SelectionIsNothing As String = "Selection is Nothing"
        Private Const SelectionIsNotRange As String = "Selection is not the Range object"
        ''' <summary>
        ''' Shared by InsertConnectedListObject, SaveByMergeDirectInternal and the
        ''' ExcelConnectionString and ConnectionString setters, each of which rejects a null or
        ''' empty connection string.
        ''' </summary>
        Private Const ConnectionStringIsNothing As String = "ConnectionString is Nothing.\r\nSpecify the connection string like\r\nSystem.Data.SqlClient;Data Source=.\SQLEXPRESS;Initial Catalog=AzureDemo50;Integrated Security=SSPI"
        Private Const ProviderIsNothing As String = "Provider is Nothing"
        ''' <summary>
        ''' Filled with the provider name the caller passed to the ProviderName setter, for example
        ''' 'Provider "xyz" not supported'.
        ''' </summary>
        Private Const ProviderNotSupported As String = "Provider ""{0}"" not supported"
        Private Const TargetRangeIsNothing As String = "TargetRange is Nothing.\r\nSpecify the range like Range(""B3"")"
        Private Const CommandTextIsNothing As String = "CommandText is Nothing"
        Private Const QueryObjectIsNothing As String = "QueryObject is Nothing.\r\nSpecify an existing database object name like ""dbo.table"""
        Private Const ObjectTypeIsNothing As String = "ObjectType is Nothing.\r\nSpecify the object type like ""table"", ""view"", ""procedure"", ""code"", or ""http"""
        Private Const QueryObjectIsNotTableOrView As String = "QueryObject is not a table or view"
        ''' <summary>
        ''' Used only by the IsRibbonField setter when FindCommandField returns Nothing for the
        ''' given name.
        ''' </summary>
        Private Const FieldNotFound As String = "Field ""{0}"" not found"
        ''' <summary>
        ''' Used by the ParameterValue and ParameterRibbonValue setters when the name is not a key
        ''' of CommandValues.
        ''' </summary>
        Private Const ParameterNotFound As String = "Parameter ""{0}"" not found"
        ''' <summary>
        ''' Used when CheckAndSaveChanges returns False but leaves its error message empty. The load
        ''' methods report that case as a cancellation rather than returning False with no
        ''' explanation.
        ''' </summary>
        Private Const Canceled As String = "Canceled"

        ''' <summary>
        ''' Starts as "ok", so reading LastResultMessage before any other call reports success.
        ''' Every method on this instance shares this one field, so the message of one call is lost
        ''' once the next call writes its own.
        ''' </summary>
        Private _LastResultMessage As String = ResultOk
        ''' <summary>
        ''' Created together with this object and handed out unchanged by the Options property.
        ''' </summary>
        Private _Options As New AddInOptions

        ''' <summary>
        ''' Reading does not reset the message. It keeps its value until a later call writes a new
        ''' one.
        ''' </summary>
        Public ReadOnly Property LastResultMessage As String Implements IAddInUtilities.LastResultMessage
            Get
                Return _LastResultMessage
            End Get
        End Property

        ''' <summary>
        ''' Failure helper for String-returning members. It records the message and returns Nothing,
        ''' so a COM caller receives a null string rather than text.
        ''' </summary>
        Private Function LastEmptyResult(ByVal message As String) As String
            _LastResultMessage = message
            Return Nothing
        End Function
        ''' <summary>
        ''' Failure helper for members that return an Object, such as the string arrays and
        ''' ParameterValue. It records the message and returns Nothing.
        ''' </summary>
        Private Function LastNothingResult(ByVal message As String) As Object
            _LastResultMessage = message
            Return Nothing
        End Function
        ''' <summary>
        ''' Failure helper for Boolean members. The getters QueryLocked, IsRibbonField and
        ''' HasParameter also use it, so their False result is ambiguous unless LastResultMessage is
        ''' checked.
        ''' </summary>
        Private Function LastBadResult(ByVal message As String) As Boolean
            _LastResultMessage = message
            Return False
        End Function
        ''' <summary>
        ''' Success with a custom message instead of "ok"; the result is always True.
        ''' </summary>
        Private Function LastOkResult(ByVal message As String) As Boolean
            _LastResultMessage = message
            Return True
        End Function
        ''' <summary>
        ''' Standard success exit: sets "ok" and returns True.
        ''' </summary>
        Private Function LastOkResult() As Boolean
            _LastResultMessage = ResultOk
            Return True
        End Function
        ''' <summary>
        ''' Used where a member's success value is produced after the checks, for example the SQL
        ''' text or a setter's side effect. It clears any old error first, so that a later failure
        ''' can still overwrite it.
        ''' </summary>
        Private Sub ResetLastResult()
            _LastResultMessage = ResultOk
        End Sub

        ''' <summary>
        ''' With a ListObject, looks up its DbListObject. With Nothing, uses the active DbListObject
        ''' of the active sheet, but only when that sheet is a worksheet. A missing or non-worksheet
        ''' active sheet yields Nothing, which callers report as ListObjectNotFound, not
        ''' ActiveSheetIsNotWorksheet. The method is Shared and does not touch _LastResultMessage.
        ''' </summary>
        Private Shared Function GetDbListObject(ByVal lo As Excel.ListObject) As DbListObject
            Dim ret As DbListObject = Nothing
            If lo Is Nothing Then
                Dim activeSheet As Object = ExcelApp.DbApp.Application.ActiveSheet
                ' OrElse short-circuits, so GetSheetType is never called with Nothing, and the
                ' cast below is reached only for a real worksheet.
                If activeSheet Is Nothing OrElse ExcelFunctions.GetSheetType(activeSheet) <> Excel.XlSheetType.xlWorksheet Then
                    Return Nothing
                End If
                ret = DbListObjects.GetActiveDbListObject(CType(ExcelApp.DbApp.Application.ActiveSheet, Excel.Worksheet))
            Else
                ret = DbListObjects.GetDbListObject(lo)
            End If
            Return ret
        End Function

        ''' <summary>
        ''' Validates the arguments and builds a DbConnectedObjectInfo that describes where the data
        ''' comes from; ObjectType decides how ConnectionString and QueryObject are read. It then
        ''' loads the object's metadata and inserts the table. ConnectionString may be empty only
        ''' for the http and text types, where it is derived from QueryObject. Every failure returns
        ''' False with the reason in LastResultMessage.
        ''' </summary>
        Public Function InsertConnectedListObject(ByVal TargetRange As Excel.Range,
                                                  ByVal ConnectionString As String,
                                                  ByVal QueryObject As String,
                                                  ByVal ObjectType As String) As Boolean Implements IAddInUtilities.InsertConnectedListObject
            If TargetRange Is Nothing Then
                Return LastBadResult(LocalizationManager.GetString(TargetRangeIsNothing))
            End If
            If String.IsNullOrEmpty(QueryObject) Then
                Return LastBadResult(LocalizationManager.GetString(QueryObjectIsNothing))
            End If
            If String.IsNullOrEmpty(ObjectType) Then
                Return LastBadResult(LocalizationManager.GetString(ObjectTypeIsNothing))
            End If
            ' When TargetRange lies inside an existing table, the anchor is that table's top-left
            ' cell and its name is passed on to InsertListObject. Otherwise the anchor is the
            ' first cell of TargetRange, so B3:D10 gives B3.
            Dim masterCell As Excel.Range = Nothing
            Dim masterLoName As String = Nothing
            Dim lo As Excel.ListObject = TargetRange.ListObject
            If lo IsNot Nothing Then
                masterCell = CType(lo.Range.Cells(1, 1), Excel.Range)
                masterLoName = lo.Name
            Else
                masterCell = CType(TargetRange.Cells(1, 1), Excel.Range)
            End If
            ' The workbook comes from the anchor cell's sheet (a Worksheet's Parent is its
            ' Workbook), not from the active workbook, so a range in a background workbook is
            ' handled in its own workbook.
            Dim dbwb As DbWorkbook = DbApplication.GetDbWorkbook(CType(masterCell.Worksheet.Parent, Excel.Workbook))
            Dim loi As New DbConnectedObjectInfo(dbwb)
            ' This TypeName drives the IsHttp, IsText and IsDbCode checks below. The generic
            ' branch may later replace it with "QUERY".
            loi.ObjectType.TypeName = ObjectType
            If loi.ObjectType.IsHttp Then
                ' An empty connection string is built by expanding QueryObject through HttpParser
                ' with no context values.
                If String.IsNullOrEmpty(ConnectionString) Then
                    ConnectionString = HttpParser.ExpandHttpQuery(QueryObject, Nothing)
                End If
                If ConnectionString.StartsWith("http://", StringComparison.Ordinal) OrElse
                   ConnectionString.StartsWith("https://", StringComparison.Ordinal) Then
                    loi.Connection.Provider = DbProviders.WebProvider
                    loi.Connection.ServiceUrl = Galtario.WebAuth.WebAuthClient.DiscoverServiceUrl(HttpParser.ExpandHttpQuery(ConnectionString, Nothing))
                Else
                    loi.Connection.ExcelConnectionString = ConnectionString
                End If
                ' For http and text sources the query text itself becomes the object code. The
                ' query list is fixed to "(Default)" and locked, so the object stays tied to this
                ' query.
                loi.ObjectCode = QueryObject
                loi.QueryList = "(Default)"
                loi.QueryLocked = True
            ElseIf loi.ObjectType.IsText Then
                ' As in the http branch, an empty connection string is derived from QueryObject.
                If String.IsNullOrEmpty(ConnectionString) Then
                    ConnectionString = HttpParser.ExpandHttpQuery(QueryObject, Nothing)
                End If
                ' An existing file path selects the text provider, with the path as FileName.
                ' File.Exists returns False for empty or invalid paths, which then fall through to
                ' the connection-string branch.
                If File.Exists(ConnectionString) Then
                    loi.Connection.Provider = DbProviders.TextProvider
                    loi.Connection.FileName = ConnectionString
                Else
                    loi.Connection.ExcelConnectionString = ConnectionString
                End If
                loi.ObjectCode = QueryObject
                loi.QueryList = "(Default)"
                loi.QueryLocked = True
            Else
                ' Database objects have nothing to derive a connection from, so an explicit
                ' connection string is required here.
                If String.IsNullOrEmpty(ConnectionString) Then
                    Return LastBadResult(LocalizationManager.GetString(ConnectionStringIsNothing))
                End If
                loi.Connection.ExcelConnectionString = ConnectionString
                ' Code object types keep QueryObject verbatim as the object code, without parsing
                ' it.
                If loi.ObjectType.IsDbCode Then
                    loi.ObjectCode = QueryObject
                Else
                    ' The parser classifies QueryObject. If no object name can be extracted, the
                    ' text is stored as code and the type becomes "QUERY". If the parser reports a
                    ' VIEW and the text does not start with "SELECT ", as with "dbo.view1", it is
                    ' treated as an object name. Anything else, such as "SELECT * FROM dbo.table",
                    ' becomes CommandText. The comparison with "VIEW" is ordinal and
                    ' case-sensitive.
                    Dim commandObjectType As String = DbSqlParser.GetObjectTypeFromCommandText(QueryObject)
                    If String.IsNullOrEmpty(DbSqlParser.GetQueryObjectFromCommandText(QueryObject)) Then
                        loi.ObjectCode = QueryObject
                        loi.ObjectType.TypeName = "QUERY"
                    ElseIf String.Equals(commandObjectType, "VIEW") AndAlso Not QueryObject.TrimStart().StartsWith("SELECT ", StringComparison.OrdinalIgnoreCase) Then
                        loi.QueryObject = QueryObject
                    Else
                        loi.CommandText = QueryObject
                    End If
                End If
            End If
            ' LoadObjectInformation fills in the object's metadata from the source. If it fails,
            ' its LastMessage becomes this call's result.
            If Not DbLoader.LoadObjectInformation(loi) Then
                Return LastBadResult(DbLoader.LastMessage)
            End If
            ' InsertListObject reports failure only through the ByRef errorMessage. An empty
            ' message after the call counts as success.
            Dim errorMessage As String = Nothing
            DbDataTable.InsertListObject(masterCell.Worksheet, masterCell.Address, loi, False, masterLoName, errorMessage)
            If String.IsNullOrEmpty(errorMessage) Then
                ' The ribbon is refreshed only after a successful insert, so that its
                ' table-dependent controls reflect the new table.
                DbExcelEvents.DbRibbonUpdate.UpdateRibbon()
                Return LastOkResult()
            End If
            Return LastBadResult(errorMessage)
        End Function

        ''' <summary>
        ''' Returns the SQL that Save would run, without executing it; SaveSQL is called with
        ''' byMerge False.
        ''' </summary>
        Public Function GetSaveSQL(Optional ByVal ListObject As Excel.ListObject = Nothing) As String Implements IAddInUtilities.GetSaveSQL
            Return SaveSQL(ListObject, False)
        End Function
        ''' <summary>
        ''' Returns the merge variant of the save SQL, without executing it; SaveSQL is called with
        ''' byMerge True.
        ''' </summary>
        Public Function GetSaveByMergeSQL(Optional ByVal ListObject As Excel.ListObject = Nothing) As String Implements IAddInUtilities.GetSaveByMergeSQL
            Return SaveSQL(ListObject, True)
        End Function
        ''' <summary>
        ''' Builds the change-saving SQL for a table: a plain save when byMerge is False, a merge
        ''' when it is True. The active-sheet check matters only when no ListObject is passed,
        ''' because GetDbListObject then falls back to the active sheet. Failures return Nothing
        ''' with a message.
        ''' </summary>
        Public Function SaveSQL(ByVal ListObject As Excel.ListObject, ByVal byMerge As Boolean) As String
            If ListObject Is Nothing AndAlso ExcelApp.DbApp.Application.ActiveSheet Is Nothing Then
                Return LastEmptyResult(LocalizationManager.GetString(ActiveSheetIsNothing))
            End If
            Dim dbListObj As DbListObject = GetDbListObject(ListObject)
            If dbListObj Is Nothing Then
                Return LastEmptyResult(LocalizationManager.GetString(ListObjectNotFound))
            End If
            ' Resetting before generation means a successful SQL return leaves LastResultMessage
            ' at "ok".
            ResetLastResult()
            Try
                ' Values of the named cells on the table's own sheet are passed to the SQL
                ' generator as context.
                Dim contextValues As IDictionary(Of String, Object) = DbNamedCells.GetContextValues(dbListObj.Worksheet)
                Return dbListObj.GetSaveChangesSQL(contextValues, byMerge)
            Catch ex As COMException
                Return LastEmptyResult(ex.Message & vbCrLf & vbCrLf & ex.StackTrace)
            End Try
        End Function

        ''' <summary>
        ''' Saves the pending changes of one table through DbDataTable.SaveChanges. Its two Boolean
        ''' flags are the reverse of those SaveByMerge passes. Without a ListObject, the active
        ''' table of the active sheet is used.
        ''' </summary>
        Public Function Save(Optional ByVal ListObject As Excel.ListObject = Nothing) As Boolean Implements IAddInUtilities.Save
            If ListObject Is Nothing AndAlso ExcelApp.DbApp.Application.ActiveSheet Is Nothing Then
                Return LastBadResult(LocalizationManager.GetString(ActiveSheetIsNothing))
            End If
            Dim dbListObj As DbListObject = GetDbListObject(ListObject)
            If dbListObj Is Nothing Then
                Return LastBadResult(LocalizationManager.GetString(ListObjectNotFound))
            End If
            Dim errorMessage As String = Nothing
            ' SaveChanges returns False together with its reason in errorMessage, which becomes
            ' LastResultMessage.
            If Not DbDataTable.SaveChanges(dbListObj, True, False, errorMessage) Then
                Return LastBadResult(errorMessage)
            End If
            DbExcelEvents.DbRibbonUpdate.UpdateRibbon()
            Return LastOkResult()
        End Function

        ''' <summary>
        ''' Same save flow as Save, but the DbListObject is looked up from a PivotTable. There is no
        ''' fallback to the active sheet, so Nothing is rejected at once.
        ''' </summary>
        Public Function SavePivotTable(ByVal PivotTable As Excel.PivotTable) As Boolean Implements IAddInUtilities.SavePivotTable
            If PivotTable Is Nothing Then
                Return LastBadResult(LocalizationManager.GetString(PivotTableIsNothing))
            End If
            Dim dbListObj As DbListObject = DbListObjects.GetDbListObject(PivotTable)
            Dim errorMessage As String = Nothing
            If Not DbDataTable.SaveChanges(dbListObj, True, False, errorMessage) Then
                Return LastBadResult(errorMessage)
            End If
            DbExcelEvents.DbRibbonUpdate.UpdateRibbon()
            Return LastOkResult()
        End Function

        ''' <summary>
        ''' Saves by merge. With no ListObject the target comes from GetDbListObjectForMerge rather
        ''' than GetDbListObject, so it need not be the active sheet's active table.
        ''' </summary>
        Public Function SaveByMerge(Optional ByVal ListObject As Excel.ListObject = Nothing) As Boolean Implements IAddInUtilities.SaveByMerge
            If ListObject Is Nothing AndAlso ExcelApp.DbApp.Application.ActiveSheet Is Nothing Then
                Return LastBadResult(LocalizationManager.GetString(ActiveSheetIsNothing))
            End If
            Dim errorMessage As String = Nothing
            Dim dbListObj As DbListObject
            If ListObject Is Nothing Then
                dbListObj = ExcelApp.DbApp.GetDbListObjectForMerge()
            Else
                dbListObj = GetDbListObject(ListObject)
            End If
            If dbListObj Is Nothing Then
                Return LastBadResult(LocalizationManager.GetString(ListObjectNotFound))
            End If
            ' The flags are False, True, the reverse of the plain save, which selects the merge
            ' path in SaveChanges.
            If Not DbDataTable.SaveChanges(dbListObj, False, True, errorMessage) Then
                Return LastBadResult(errorMessage)
            End If
            DbExcelEvents.DbRibbonUpdate.UpdateRibbon()
            Return LastOkResult()
        End Function

        ''' <summary>
        ''' Returns the merge SQL that SaveByMergeDirect would execute against the given target
        ''' object. Nothing means failure, with the reason in LastResultMessage.
        ''' </summary>
        Public Function GetSaveByMergeDirectSQL(ByVal ListObject As Excel.ListObject,
                                                ByVal ConnectionString As String,
                                                ByVal QueryObject As String,
                                                ByVal ObjectType As String) As String Implements IAddInUtilities.GetSaveByMergeDirectSQL
            Dim query As String = Nothing
            If Not SaveByMergeDirectInternal(ListObject, ConnectionString, QueryObject, ObjectType, False, query) Then
                Return Nothing
            End If
            Return query
        End Function
        ''' <summary>
        ''' Same as GetSaveByMergeDirectSQL but executes the script; the generated query is
        ''' discarded, and only the success flag is returned.
        ''' </summary>
        Public Function SaveByMergeDirect(ByVal ListObject As Excel.ListObject,
                                          ByVal ConnectionString As String,
                                          ByVal QueryObject As String,
                                          ByVal ObjectType As String) As Boolean Implements IAddInUtilities.SaveByMergeDirect
            Dim query As String = Nothing
            Return SaveByMergeDirectInternal(ListObject, ConnectionString, QueryObject, ObjectType, True, query)
        End Function

        ''' <summary>
        ''' Merges the changes of one table into a database object chosen by the caller through
        ''' connectionString, queryObject and objectType, which need not be the table's own source.
        ''' The checks run in this order: active sheet, connection string, query object, object
        ''' type, table. The first one that fails decides the message. The target is described by a
        ''' new DbConnectedObjectInfo in the table's workbook, its metadata is loaded, and
        ''' DbChangeCache builds the merge query from the table's changes. The query is returned
        ''' through ByRef query once it has been built.
        ''' </summary>
        Private Function SaveByMergeDirectInternal(ByVal ListObject As Excel.ListObject,
                                                   ByVal connectionString As String,
                                                   ByVal queryObject As String,
                                                   ByVal objectType As String,
                                                   ByVal isExecute As Boolean,
                                                   ByRef query As String) As Boolean
            If ListObject Is Nothing AndAlso ExcelApp.DbApp.Application.ActiveSheet Is Nothing Then
                Return LastBadResult(LocalizationManager.GetString(ActiveSheetIsNothing))
            End If
            If String.IsNullOrEmpty(connectionString) Then
                Return LastBadResult(LocalizationManager.GetString(ConnectionStringIsNothing))
            End If
            If String.IsNullOrEmpty(queryObject) Then
                Return LastBadResult(LocalizationManager.GetString(QueryObjectIsNothing))
            End If
            If String.IsNullOrEmpty(objectType) Then
                Return LastBadResult(LocalizationManager.GetString(ObjectTypeIsNothing))
            End If
            Dim dbListObj As DbListObject = GetDbListObject(ListObject)
            If dbListObj Is Nothing Then
                Return LastBadResult(LocalizationManager.GetString(ListObjectNotFound))
            End If
            ' The target info belongs to the table's workbook, so it resolves relative settings
            ' against that workbook rather than the active one.
            Dim loi As New DbConnectedObjectInfo(dbListObj.DbWorkbook)
            loi.Connection.ExcelConnectionString = connectionString
            loi.ObjectType.TypeName = objectType
            ' IsSqlCode decides whether queryObject is code to store as ObjectCode or an object
            ' name such as "dbo.table" to store as QueryObject.
            If DbSqlParser.IsSqlCode(queryObject) Then
                loi.ObjectCode = queryObject
            Else
                loi.QueryObject = queryObject
            End If
            If Not DbLoader.LoadObjectInformation(loi) Then
                Return LastBadResult(DbLoader.LastMessage)
            End If
            ' Named-cell values of the table's sheet feed the query builder, as in SaveSQL.
            Dim contextValues As IDictionary(Of String, Object) = DbNamedCells.GetContextValues(dbListObj.Worksheet)
            Dim qb As IDbQueryBuilder = DbChangeCache.GetSaveChangeQueryBuilderMerge(dbListObj, contextValues, False, loi)
            query = qb.Query
            ' The builder signals that there is nothing to merge by returning a SQL comment that
            ' starts "-- There are no". That text is used as a localization key and reported as a
            ' failure, so nothing is executed, and GetSaveByMergeDirectSQL returns Nothing.
            If query.StartsWith("-- There are no", StringComparison.Ordinal) Then
                Return LastBadResult(LocalizationManager.GetString(query))
            End If
            ' In SQL-only mode the method stops here, before any database access, with the query
            ' already in the ByRef argument.
            If Not isExecute Then
                Return True
            End If
            ' The script runs on the target connection with no parameter set. DbLoader's
            ' LastMessage explains a failure.
            If Not DbLoader.ExecuteNonQuery(loi.Connection, query, Nothing) Then
                Return LastBadResult(DbLoader.LastMessage)
            End If
            Return LastOkResult()
        End Function

        ''' <summary>
        ''' Saves every table on a sheet through DbSaveSheet. Unlike the single-table methods, it
        ''' reports a chart or other non-worksheet active sheet with its own
        ''' ActiveSheetIsNotWorksheet message.
        ''' </summary>
        Public Function SaveAllSheetTables(Optional ByVal Worksheet As Excel.Worksheet = Nothing) As Boolean Implements IAddInUtilities.SaveAllSheetTables
            If Worksheet Is Nothing Then
                Dim activeSheet As Object = ExcelApp.DbApp.Application.ActiveSheet
                If activeSheet Is Nothing Then
                    Return LastBadResult(LocalizationManager.GetString(ActiveSheetIsNothing))
                End If
                If ExcelFunctions.GetSheetType(activeSheet) <> Excel.XlSheetType.xlWorksheet Then
                    Return LastBadResult(LocalizationManager.GetString(ActiveSheetIsNotWorksheet))
                End If
                Worksheet = CType(activeSheet, Excel.Worksheet)
            End If
            Dim errorMessage As String = Nothing
            If Not ExcelApp.DbApp.DbSaveSheet(Worksheet, errorMessage) Then
                Return LastBadResult(errorMessage)
            End If
            DbExcelEvents.DbRibbonUpdate.UpdateRibbon()
            Return LastOkResult()
        End Function

        ''' <summary>
        ''' With UseWizard (the default) this only opens the save-all form and returns True whatever
        ''' the user does there, and the ribbon is not refreshed. Without the wizard it saves each
        ''' editable table in turn and stops at the first failure. Tables saved before that point
        ''' stay saved, and the ribbon is refreshed only when all of them succeed.
        ''' </summary>
        Public Function SaveAllWorkbookTables(Optional ByVal Workbook As Excel.Workbook = Nothing,
                                              Optional ByVal UseWizard As Boolean = True) As Boolean Implements IAddInUtilities.SaveAllWorkbookTables
            If Workbook Is Nothing Then
                Workbook = ExcelApp.DbApp.Application.ActiveWorkbook
            End If
            If Workbook Is Nothing Then
                Return LastBadResult(LocalizationManager.GetString(ActiveWorkbookIsNothing))
            End If
            If UseWizard Then
                ExcelApp.DbApp.RunFormSaveAll(Workbook)
            Else
                Dim errorMessage As String = Nothing
                For Each dbListObj As DbListObject In DbListObjects.GetListObjects(Workbook)
                    ' Tables that are not editable are skipped silently and never affect the
                    ' result.
                    If dbListObj.IsEditable Then
                        If Not DbDataTable.SaveChanges(dbListObj, True, False, errorMessage) Then
                            Return LastBadResult(errorMessage)
                        End If
                    End If
                Next
                DbExcelEvents.DbRibbonUpdate.UpdateRibbon()
            End If
            Return LastOkResult()
        End Function

        ''' <summary>
        ''' Reloads one table. Unless IgnoreChanges is True, CheckAndSaveChanges runs first and may
        ''' save pending edits. When it returns False without a message, the load is reported as
        ''' Canceled. ReloadQuery then refreshes the data, and ReloadMetadata asks it to refresh the
        ''' object's metadata too.
        ''' </summary>
        Public Function Load(Optional ByVal ListObject As Excel.ListObject = Nothing,
                             Optional ByVal ReloadMetadata As Boolean = False,
                             Optional ByVal IgnoreChanges As Boolean = False) As Boolean Implements IAddInUtilities.Load
            If ListObject Is Nothing AndAlso ExcelApp.DbApp.Application.ActiveSheet Is Nothing Then
                Return LastBadResult(LocalizationManager.GetString(ActiveSheetIsNothing))
            End If
            Dim dbListObj As DbListObject = GetDbListObject(ListObject)
            If dbListObj Is Nothing Then
                Return LastBadResult(LocalizationManager.GetString(ListObjectNotFound))
            End If
            Dim errorMessage As String = Nothing
            ' With IgnoreChanges the pending-change check is skipped and the reload goes ahead
            ' directly.
            If Not IgnoreChanges Then
                If Not DbDataTable.CheckAndSaveChanges(dbListObj, errorMessage) Then
                    If String.IsNullOrEmpty(errorMessage) Then
                        errorMessage = LocalizationManager.GetString(Canceled)
                    End If
                    Return LastBadResult(errorMessage)
                End If
            End If
            If Not DbDataTable.ReloadQuery(dbListObj, ReloadMetadata, False, errorMessage) Then
                Return LastBadResult(errorMessage)
            End If
            DbExcelEvents.DbRibbonUpdate.UpdateRibbon()
            Return LastOkResult()
        End Function

        ''' <summary>
        ''' Same check-then-reload sequence as Load, for the object behind a PivotTable, with no
        ''' fallback to the active sheet.
        ''' </summary>
        Public Function LoadPivotTable(ByVal PivotTable As Excel.PivotTable,
                                       Optional ByVal ReloadMetadata As Boolean = False,
                                       Optional ByVal IgnoreChanges As Boolean = False) As Boolean Implements IAddInUtilities.LoadPivotTable
            If PivotTable Is Nothing Then
                Return LastBadResult(LocalizationManager.GetString(PivotTableIsNothing))
            End If
            Dim dbListObj As DbListObject = DbListObjects.GetDbListObject(PivotTable)
            Dim errorMessage As String = Nothing
            If Not IgnoreChanges Then
                If Not DbDataTable.CheckAndSaveChanges(dbListObj, errorMessage) Then
                    If String.IsNullOrEmpty(errorMessage) Then
                        errorMessage = LocalizationManager.GetString(Canceled)
                    End If
                    Return LastBadResult(errorMessage)
                End If
            End If
            If Not DbDataTable.ReloadQuery(dbListObj, ReloadMetadata, False, errorMessage) Then
                Return LastBadResult(errorMessage)
            End If
            DbExcelEvents.DbRibbonUpdate.UpdateRibbon()
            Return LastOkResult()
        End Function

        ''' <summary>
        ''' Runs the check-then-reload sequence for each table on the sheet, in the order
        ''' GetListObjects returns them. The first failure or cancel ends the loop, so tables
        ''' handled before it stay reloaded, and the ribbon is refreshed once, only after all
        ''' succeed.
        ''' </summary>
        Public Function LoadAllSheetTables(Optional ByVal Worksheet As Excel.Worksheet = Nothing,
                                           Optional ByVal ReloadMetadata As Boolean = False,
                                           Optional ByVal IgnoreChanges As Boolean = False) As Boolean Implements IAddInUtilities.LoadAllSheetTables
            If Worksheet Is Nothing Then
                Dim activeSheet As Object = ExcelApp.DbApp.Application.ActiveSheet
                If activeSheet Is Nothing Then
                    Return LastBadResult(LocalizationManager.GetString(ActiveSheetIsNothing))
                End If
                If ExcelFunctions.GetSheetType(activeSheet) <> Excel.XlSheetType.xlWorksheet Then
                    Return LastBadResult(LocalizationManager.GetString(ActiveSheetIsNotWorksheet))
                End If
                Worksheet = CType(activeSheet, Excel.Worksheet)
            End If
            Dim errorMessage As String = Nothing
            For Each dbListObj As DbListObject In DbListObjects.GetListObjects(Worksheet)
                If Not IgnoreChanges Then
                    If Not DbDataTable.CheckAndSaveChanges(dbListObj, errorMessage) Then
                        If String.IsNullOrEmpty(errorMessage) Then
                            errorMessage = LocalizationManager.GetString(Canceled)
                        End If
                        Return LastBadResult(errorMessage)
                    End If
                End If
                If Not DbDataTable.ReloadQuery(dbListObj, ReloadMetadata, False, errorMessage) Then
                    Return LastBadResult(errorMessage)
                End If
            Next
            DbExcelEvents.DbRibbonUpdate.UpdateRibbon()
            Return LastOkResult()
        End Function

        ''' <summary>
        ''' Workbook-wide reload. UseWizard (the default) opens the load-all form and returns True
        ''' regardless of its outcome. Otherwise each table goes through the same check-then-reload
        ''' sequence as Load, stopping at the first failure.
        ''' </summary>
        Public Function LoadAllWorkbookTables(Optional ByVal Workbook As Excel.Workbook = Nothing,
                                              Optional ByVal ReloadMetadata As Boolean = False,
                                              Optional ByVal IgnoreChanges As Boolean = False,
                                              Optional ByVal UseWizard As Boolean = True) As Boolean Implements IAddInUtilities.LoadAllWorkbookTables
            If Workbook Is Nothing Then
                Workbook = ExcelApp.DbApp.Application.ActiveWorkbook
            End If
            If Workbook Is Nothing Then
                Return LastBadResult(LocalizationManager.GetString(ActiveWorkbookIsNothing))
            End If
            If UseWizard Then
                ExcelApp.DbApp.RunFormLoadAll(Workbook)
            Else
                Dim errorMessage As String = Nothing
                For Each dbListObj As DbListObject In DbListObjects.GetListObjects(Workbook)
                    If Not IgnoreChanges Then
                        If Not DbDataTable.CheckAndSaveChanges(dbListObj, errorMessage) Then
                            If String.IsNullOrEmpty(errorMessage) Then
                                errorMessage = LocalizationManager.GetString(Canceled)
                            End If
                            Return LastBadResult(errorMessage)
                        End If
                    End If
                    If Not DbDataTable.ReloadQuery(dbListObj, ReloadMetadata, False, errorMessage) Then
                        Return LastBadResult(errorMessage)
                    End If
                Next
                DbExcelEvents.DbRibbonUpdate.UpdateRibbon()
            End If
            Return LastOkResult()
        End Function

        ''' <summary>
        ''' Reads the current named-cell values of the sheet and asks DbDataTable to reload the
        ''' parameter queries that depend on them. The ribbon is refreshed when
        ''' ReloadParameterQueries returns True. Failure is judged only by errorMessage, so a False
        ''' return with an empty message still ends in success.
        ''' </summary>
        Public Function RebuildCommandTextFromNamedCells(Optional ByVal Worksheet As Excel.Worksheet = Nothing) As Boolean Implements IAddInUtilities.RebuildCommandTextFromNamedCells
            If Worksheet Is Nothing Then
                Dim activeSheet As Object = ExcelApp.DbApp.Application.ActiveSheet
                If activeSheet Is Nothing Then
                    Return LastBadResult(LocalizationManager.GetString(ActiveSheetIsNothing))
                End If
                If ExcelFunctions.GetSheetType(activeSheet) <> Excel.XlSheetType.xlWorksheet Then
                    Return LastBadResult(LocalizationManager.GetString(ActiveSheetIsNotWorksheet))
                End If
                Worksheet = CType(activeSheet, Excel.Worksheet)
            End If
            Dim contextValues As IDictionary(Of String, Object) = DbNamedCells.GetContextValues(Worksheet)
            Dim isRefreshed As Boolean = False
            Dim errorMessage As String = Nothing
            If DbDataTable.ReloadParameterQueries(Worksheet, contextValues, isRefreshed, errorMessage) Then
                DbExcelEvents.DbRibbonUpdate.UpdateRibbon()
            End If
            If Not String.IsNullOrEmpty(errorMessage) Then
                Return LastBadResult(errorMessage)
            End If
            Return LastOkResult()
        End Function

        ''' <summary>
        ''' Reloads the query list named by the table, using the table's workbook and connection.
        ''' Other tables that share that list are affected through the same call.
        ''' </summary>
        Public Function ReloadQueryList(Optional ByVal ListObject As Excel.ListObject = Nothing) As Boolean Implements IAddInUtilities.ReloadQueryList
            If ListObject Is Nothing AndAlso ExcelApp.DbApp.Application.ActiveSheet Is Nothing Then
                Return LastBadResult(LocalizationManager.GetString(ActiveSheetIsNothing))
            End If
            Dim dbListObj As DbListObject = GetDbListObject(ListObject)
            If dbListObj Is Nothing Then
                Return LastBadResult(LocalizationManager.GetString(ListObjectNotFound))
            End If
            Dim errorMessage As String = Nothing
            If Not DbQueryList.ReloadQueryList(dbListObj.Workbook, dbListObj.Connection, dbListObj.QueryList, errorMessage) Then
                Return LastBadResult(errorMessage)
            End If
            DbExcelEvents.DbRibbonUpdate.UpdateRibbon()
            Return LastOkResult()
        End Function

        'properties

        Public Property ExcelConnectionString(ByVal ListObject As Excel.ListObject) As String
            Get
                ' The getter returns the connection in its Excel form, as stored on the table's
                ' connection; Nothing means the target was not found. This property is not part of
                ' the COM interface.
                If ListObject Is Nothing AndAlso ExcelApp.DbApp.Application.ActiveSheet Is Nothing Then
                    Return LastEmptyResult(LocalizationManager.GetString(ActiveSheetIsNothing))
                End If
                Dim dbListObj As DbListObject = GetDbListObject(ListObject)
                If dbListObj Is Nothing Then
                    Return LastEmptyResult(LocalizationManager.GetString(ListObjectNotFound))
                End If
                Return dbListObj.Connection.ExcelConnectionString
            End Get
            Set(ByVal value As String)
                ' The value is validated before the target is resolved, so an empty value reports
                ' ConnectionStringIsNothing even when no table exists.
                If String.IsNullOrEmpty(value) Then
                    _LastResultMessage = LocalizationManager.GetString(ConnectionStringIsNothing)
                    Return
                End If
                If ListObject Is Nothing AndAlso ExcelApp.DbApp.Application.ActiveSheet Is Nothing Then
                    _LastResultMessage = LocalizationManager.GetString(ActiveSheetIsNothing)
                    Return
                End If
                Dim dbListObj As DbListObject = GetDbListObject(ListObject)
                If dbListObj Is Nothing Then
                    _LastResultMessage = LocalizationManager.GetString(ListObjectNotFound)
                    Return
                End If
                ' A new DbObjectConnection with the old CurrentDirectory replaces the connection
                ' through ChangeConnection rather than editing the current one in place. The
                ' message is reset first, so an exception from ChangeConnection propagates with
                ' "ok" already set.
                Dim newLoc As New DbObjectConnection(dbListObj.Connection.CurrentDirectory)
                newLoc.ExcelConnectionString = value
                ResetLastResult()
                dbListObj.ChangeConnection(newLoc)
            End Set
        End Property

        ''' <summary>
        ''' The getter returns the provider name of the table's connection. The setter swaps only
        ''' the provider and keeps the current connection string.
        ''' </summary>
        Public Property ProviderName(ByVal ListObject As Excel.ListObject) As String Implements IAddInUtilities.ProviderName
            Get
                If ListObject Is Nothing AndAlso ExcelApp.DbApp.Application.ActiveSheet Is Nothing Then
                    Return LastEmptyResult(LocalizationManager.GetString(ActiveSheetIsNothing))
                End If
                Dim dbListObj As DbListObject = GetDbListObject(ListObject)
                If dbListObj Is Nothing Then
                    Return LastEmptyResult(LocalizationManager.GetString(ListObjectNotFound))
                End If
                Return dbListObj.Connection.Provider.ProviderName
            End Get
            Set(ByVal value As String)
                If String.IsNullOrEmpty(value) Then
                    _LastResultMessage = LocalizationManager.GetString(ProviderIsNothing)
                    Return
                End If
                If ListObject Is Nothing AndAlso ExcelApp.DbApp.Application.ActiveSheet Is Nothing Then
                    _LastResultMessage = LocalizationManager.GetString(ActiveSheetIsNothing)
                    Return
                End If
                Dim dbListObj As DbListObject = GetDbListObject(ListObject)
                If dbListObj Is Nothing Then
                    _LastResultMessage = LocalizationManager.GetString(ListObjectNotFound)
                    Return
                End If
                Dim newLoc As New DbObjectConnection(dbListObj.Connection.CurrentDirectory)
                ' The new provider is combined with the current connection string. If
                ' SetConnectionString resolves it to an Unknown or Excel provider type, the change
                ' is refused and the table keeps its old connection, so a value like "xyz" gives
                ' 'Provider "xyz" not supported'.
                newLoc.SetConnectionString(value, dbListObj.Connection.ConnectionString)
                If newLoc.Provider.ProviderType = DbProviderType.Unknown OrElse newLoc.Provider.ProviderType = DbProviderType.Excel Then
                    _LastResultMessage = LocalizationManager.GetString(ProviderNotSupported, value)
                    Return
                End If
                ResetLastResult()
                dbListObj.ChangeConnection(newLoc)
            End Set
        End Property

        ''' <summary>
        ''' The getter returns the provider-level connection string. The setter replaces it while
        ''' keeping the current provider name, the mirror image of the ProviderName setter.
        ''' </summary>
        Public Property ConnectionString(ByVal ListObject As Excel.ListObject) As String Implements IAddInUtilities.ConnectionString
            Get
                If ListObject Is Nothing AndAlso ExcelApp.DbApp.Application.ActiveSheet Is Nothing Then
                    Return LastEmptyResult(LocalizationManager.GetString(ActiveSheetIsNothing))
                End If
                Dim dbListObj As DbListObject = GetDbListObject(ListObject)
                If dbListObj Is Nothing Then
                    Return LastEmptyResult(LocalizationManager.GetString(ListObjectNotFound))
                End If
                Return dbListObj.Connection.ConnectionString
            End Get
            Set(ByVal value As String)
                If String.IsNullOrEmpty(value) Then
                    _LastResultMessage = LocalizationManager.GetString(ConnectionStringIsNothing)
                    Return
                End If
                If ListObject Is Nothing AndAlso ExcelApp.DbApp.Application.ActiveSheet Is Nothing Then
                    _LastResultMessage = LocalizationManager.GetString(ActiveSheetIsNothing)
                    Return
                End If
                Dim dbListObj As DbListObject = GetDbListObject(ListObject)
                If dbListObj Is Nothing Then
                    _LastResultMessage = LocalizationManager.GetString(ListObjectNotFound)
                    Return
                End If
                Dim newLoc As New DbObjectConnection(dbListObj.Connection.CurrentDirectory)
                ' The provider is taken from the existing connection, and unlike the ProviderName
                ' setter no provider-type check is made before ChangeConnection.
                newLoc.SetConnectionString(dbListObj.Connection.Provider.ProviderName, value)
                ResetLastResult()
                dbListObj.ChangeConnection(newLoc)
            End Set
        End Property
        ''' <summary>
        ''' The getter returns the stored CommandText. The setter writes the new text and then calls
        ''' UpdateListObjectCommandText. It neither reloads the data nor refreshes the ribbon.
        ''' </summary>
        Public Property CommandText(ByVal ListObject As Excel.ListObject) As String Implements IAddInUtilities.CommandText
            Get
                If ListObject Is Nothing AndAlso ExcelApp.DbApp.Application.ActiveSheet Is Nothing Then
                    Return LastEmptyResult(LocalizationManager.GetString(ActiveSheetIsNothing))
                End If
                Dim dbListObj As DbListObject = GetDbListObject(ListObject)
                If dbListObj Is Nothing Then
                    Return LastEmptyResult(LocalizationManager.GetString(ListObjectNotFound))
                End If
                Return dbListObj.CommandText
            End Get
            Set(ByVal value As String)
                If String.IsNullOrEmpty(value) Then
                    _LastResultMessage = LocalizationManager.GetString(CommandTextIsNothing)
                    Return
                End If
                If ListObject Is Nothing AndAlso ExcelApp.DbApp.Application.ActiveSheet Is Nothing Then
                    _LastResultMessage = LocalizationManager.GetString(ActiveSheetIsNothing)
                    Return
                End If
                Dim dbListObj As DbListObject = GetDbListObject(ListObject)
                If dbListObj Is Nothing Then
                    _LastResultMessage = LocalizationManager.GetString(ListObjectNotFound)
                    Return
                End If
                ResetLastResult()
                dbListObj.CommandText = value
                dbListObj.UpdateListObjectCommandText()
            End Set
        End Property
        ''' <summary>
        ''' The getter returns the database object the table queries. The setter resolves the target
        ''' before validating the value, the reverse of most setters here. A null or empty value is
        ''' rejected with QueryObjectIsNothing.
        ''' </summary>
        Public Property QueryObject(ByVal ListObject As Excel.ListObject) As String Implements IAddInUtilities.QueryObject
            Get
                If ListObject Is Nothing AndAlso ExcelApp.DbApp.Application.ActiveSheet Is Nothing Then
                    Return LastEmptyResult(LocalizationManager.GetString(ActiveSheetIsNothing))
                End If
                Dim dbListObj As DbListObject = GetDbListObject(ListObject)
                If dbListObj Is Nothing Then
                    Return LastEmptyResult(LocalizationManager.GetString(ListObjectNotFound))
                End If
                Return dbListObj.QueryObject
            End Get
            Set(ByVal value As String)
                If ListObject Is Nothing AndAlso ExcelApp.DbApp.Application.ActiveSheet Is Nothing Then
                    _LastResultMessage = LocalizationManager.GetString(ActiveSheetIsNothing)
                    Return
                End If
                Dim dbListObj As DbListObject = GetDbListObject(ListObject)
                If dbListObj Is Nothing Then
                    _LastResultMessage = LocalizationManager.GetString(ListObjectNotFound)
                    Return
                End If
                If String.IsNullOrEmpty(value) Then
                    _LastResultMessage = LocalizationManager.GetString(QueryObjectIsNothing)
                    Return
                End If
                ResetLastResult()
                Dim errorMessage As String = Nothing
                ' ChangeQuery does the switch. Only when it returns True are both ribbons
                ' refreshed and the add-in tab activated.
                If ExcelApp.DbApp.ChangeQuery(dbListObj, value, errorMessage) Then
                    DbExcelEvents.DbRibbonUpdate.UpdateRibbon()
                    DbExcelEvents.DbRibbonUpdate.ActivateTab()
                    TableViews.DvExcelEvents.DvRibbonUpdate.UpdateRibbon()
                End If
                ' An error message from ChangeQuery is kept even when ChangeQuery returned True,
                ' so it overrides the "ok" set above.
                If Not String.IsNullOrEmpty(errorMessage) Then
                    _LastResultMessage = errorMessage
                End If
            End Set
        End Property
        ''' <summary>
        ''' The getter returns the name of the table's query list. The setter stores a new one and
        ''' writes the table settings back to the workbook with SaveInWorkbook.
        ''' </summary>
        Public Property QueryList(ByVal ListObject As Excel.ListObject) As String Implements IAddInUtilities.QueryList
            Get
                If ListObject Is Nothing AndAlso ExcelApp.DbApp.Application.ActiveSheet Is Nothing Then
                    Return LastEmptyResult(LocalizationManager.GetString(ActiveSheetIsNothing))
                End If
                Dim dbListObj As DbListObject = GetDbListObject(ListObject)
                If dbListObj Is Nothing Then
                    Return LastEmptyResult(LocalizationManager.GetString(ListObjectNotFound))
                End If
                Return dbListObj.QueryList
            End Get
            Set(ByVal value As String)
                If ListObject Is Nothing AndAlso ExcelApp.DbApp.Application.ActiveSheet Is Nothing Then
                    _LastResultMessage = LocalizationManager.GetString(ActiveSheetIsNothing)
                    Return
                End If
                Dim dbListObj As DbListObject = GetDbListObject(ListObject)
                If dbListObj Is Nothing Then
                    _LastResultMessage = LocalizationManager.GetString(ListObjectNotFound)
                    Return
                End If
                ' An empty value is stored as "(Default)", the same name InsertConnectedListObject
                ' gives to http and text objects.
                If String.IsNullOrEmpty(value) Then
                    value = "(Default)"
                End If
                ResetLastResult()
                dbListObj.QueryList = value
                DbListObjects.SaveInWorkbook(dbListObj.Workbook)
                DbExcelEvents.DbRibbonUpdate.UpdateRibbon()
            End Set
        End Property

        ''' <summary>
        ''' The getter returns False both for an unlocked query and for a missing target, so
        ''' LastResultMessage tells the two apart. The setter persists the flag with SaveInWorkbook,
        ''' like QueryList.
        ''' </summary>
        Public Property QueryLocked(ByVal ListObject As Excel.ListObject) As Boolean Implements IAddInUtilities.QueryLocked
            Get
                If ListObject Is Nothing AndAlso ExcelApp.DbApp.Application.ActiveSheet Is Nothing Then
                    Return LastBadResult(LocalizationManager.GetString(ActiveSheetIsNothing))
                End If
                Dim dbListObj As DbListObject = GetDbListObject(ListObject)
                If dbListObj Is Nothing Then
                    Return LastBadResult(LocalizationManager.GetString(ListObjectNotFound))
                End If
                Return dbListObj.QueryLocked
            End Get
            Set(ByVal value As Boolean)
                If ListObject Is Nothing AndAlso ExcelApp.DbApp.Application.ActiveSheet Is Nothing Then
                    _LastResultMessage = LocalizationManager.GetString(ActiveSheetIsNothing)
                    Return
                End If
                Dim dbListObj As DbListObject = GetDbListObject(ListObject)
                If dbListObj Is Nothing Then
                    _LastResultMessage = LocalizationManager.GetString(ListObjectNotFound)
                    Return
                End If
                ResetLastResult()
                dbListObj.QueryLocked = value
                DbListObjects.SaveInWorkbook(dbListObj.Workbook)
                DbExcelEvents.DbRibbonUpdate.UpdateRibbon()
            End Set
        End Property

        ''' <summary>
        ''' Returns the names in the table's query list, in the SortedList's key order. Failure
        ''' returns Nothing. An empty list returns an empty array, so callers can tell the two cases
        ''' apart.
        ''' </summary>
        Public Function GetQueryListItems(ByVal ListObject As Excel.ListObject) As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> Array Implements IAddInUtilities.GetQueryListItems
            If ListObject Is Nothing AndAlso ExcelApp.DbApp.Application.ActiveSheet Is Nothing Then
                Return LastNothingResult(LocalizationManager.GetString(ActiveSheetIsNothing))
            End If
            Dim dbListObj As DbListObject = GetDbListObject(ListObject)
            If dbListObj Is Nothing Then
                Return LastNothingResult(LocalizationManager.GetString(ListObjectNotFound))
            End If
            ResetLastResult()
            Dim objectList As SortedList(Of String, DbObjectInfo) = DbQueryList.GetObjectList(dbListObj.Workbook, dbListObj.Connection, dbListObj.QueryList)
            Dim items As New List(Of String)
            For Each key As String In objectList.Keys
                items.Add(key)
            Next
            Return items.ToArray()
        End Function

        ''' <summary>
        ''' The getter returns False for objects other than tables or views and for unknown field
        ''' names. It sets no message on those paths, so False there is not a failure. The setter
        ''' reports those same cases through LastResultMessage.
        ''' </summary>
        Public Property IsRibbonField(ByVal ListObject As Excel.ListObject, ByVal FieldName As String) As Boolean Implements IAddInUtilities.IsRibbonField
            Get
                If ListObject Is Nothing AndAlso ExcelApp.DbApp.Application.ActiveSheet Is Nothing Then
                    Return LastBadResult(LocalizationManager.GetString(ActiveSheetIsNothing))
                End If
                Dim dbListObj As DbListObject = GetDbListObject(ListObject)
                If dbListObj Is Nothing Then
                    Return LastBadResult(LocalizationManager.GetString(ListObjectNotFound))
                End If
                If Not dbListObj.ObjectType.IsDbTableOrView Then
                    Return False
                End If
                Dim field As DbFieldBaseInfo = dbListObj.FindCommandField(FieldName)
                If field Is Nothing Then
                    Return False
                End If
                Return field.IsOnRibbon
            End Get
            Set(ByVal value As Boolean)
                If ListObject Is Nothing AndAlso ExcelApp.DbApp.Application.ActiveSheet Is Nothing Then
                    _LastResultMessage = LocalizationManager.GetString(ActiveSheetIsNothing)
                    Return
                End If
                Dim dbListObj As DbListObject = GetDbListObject(ListObject)
                If dbListObj Is Nothing Then
                    _LastResultMessage = LocalizationManager.GetString(ListObjectNotFound)
                    Return
                End If
                If Not dbListObj.ObjectType.IsDbTableOrView Then
                    _LastResultMessage = LocalizationManager.GetString(QueryObjectIsNotTableOrView)
                    Return
                End If
                Dim field As DbFieldBaseInfo = dbListObj.FindCommandField(FieldName)
                If field Is Nothing Then
                    _LastResultMessage = LocalizationManager.GetString(FieldNotFound, FieldName)
                    Return
                End If
                ResetLastResult()
                field.IsOnRibbon = value
                ' Turning a field on clears its current parameter value. If its value list holds
                ' exactly one entry whose key is String.Empty, the values are loaded from the
                ' source. A load failure is only recorded as the message, and the ribbon is still
                ' refreshed.
                If field.IsOnRibbon Then
                    dbListObj(field.Name) = Nothing
                    If field.Values.Count = 1 AndAlso field.Values(0).Key = String.Empty Then
                        If Not DbLoader.LoadFieldValues(dbListObj, field, False) Then
                            LastBadResult(DbLoader.LastMessage)
                        End If
                    End If
                Else
                    ' Turning a field off removes it from CommandValues and clears its values, so
                    ' GetParameters no longer lists it and the ParameterValue setters reject its
                    ' name.
                    dbListObj.CommandValues.Remove(field.Name)
                    field.ClearValues()
                End If
                DbExcelEvents.DbRibbonUpdate.UpdateRibbon()
            End Set
        End Property

        ''' <summary>
        ''' Returns the names of all command fields in collection order, not only those used as
        ''' parameters.
        ''' </summary>
        Public Function GetFields(ByVal ListObject As Excel.ListObject) As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> Array Implements IAddInUtilities.GetFields
            If ListObject Is Nothing AndAlso ExcelApp.DbApp.Application.ActiveSheet Is Nothing Then
                Return LastNothingResult(LocalizationManager.GetString(ActiveSheetIsNothing))
            End If
            Dim dbListObj As DbListObject = GetDbListObject(ListObject)
            If dbListObj Is Nothing Then
                Return LastNothingResult(LocalizationManager.GetString(ListObjectNotFound))
            End If
            ResetLastResult()
            Dim items As New List(Of String)
            For Each item As DbFieldBaseInfo In dbListObj.CommandFields
                items.Add(item.Name)
            Next
            Return items.ToArray()
        End Function

        ''' <summary>
        ''' Returns the keys of CommandValues, which are exactly the names the ParameterValue and
        ''' ParameterRibbonValue setters accept.
        ''' </summary>
        Public Function GetParameters(ByVal ListObject As Excel.ListObject) As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> Array Implements IAddInUtilities.GetParameters
            If ListObject Is Nothing AndAlso ExcelApp.DbApp.Application.ActiveSheet Is Nothing Then
                Return LastNothingResult(LocalizationManager.GetString(ActiveSheetIsNothing))
            End If
            Dim dbListObj As DbListObject = GetDbListObject(ListObject)
            If dbListObj Is Nothing Then
                Return LastNothingResult(LocalizationManager.GetString(ListObjectNotFound))
            End If
            ResetLastResult()
            Dim items As New List(Of String)
            For Each item As String In dbListObj.CommandValues.Keys
                items.Add(item)
            Next
            Return items.ToArray()
        End Function

        ''' <summary>
        ''' Returns True only when the field exists and is either a context parameter or shown on
        ''' the ribbon. An ordinary field found by FindCommandField still gives False.
        ''' </summary>
        Public Function HasParameter(ByVal ListObject As Excel.ListObject, ByVal ParameterName As String) As Boolean Implements IAddInUtilities.HasParameter
            If ListObject Is Nothing AndAlso ExcelApp.DbApp.Application.ActiveSheet Is Nothing Then
                Return LastBadResult(LocalizationManager.GetString(ActiveSheetIsNothing))
            End If
            Dim dbListObj As DbListObject = GetDbListObject(ListObject)
            If dbListObj Is Nothing Then
                Return LastBadResult(LocalizationManager.GetString(ListObjectNotFound))
            End If
            ResetLastResult()
            Dim field As DbFieldBaseInfo = dbListObj.FindCommandField(ParameterName)
            Return field IsNot Nothing AndAlso (field.IsContextParameter OrElse field.IsOnRibbon)
        End Function

        ''' <summary>
        ''' The getter reads the value through the table's indexer and, on success, leaves
        ''' LastResultMessage as it was. The setter changes only existing CommandValues keys. An
        ''' unknown name is rejected and never added.
        ''' </summary>
        Public Property ParameterValue(ByVal ListObject As Excel.ListObject, ByVal ParameterName As String) As Object Implements IAddInUtilities.ParameterValue
            Get
                If ListObject Is Nothing AndAlso ExcelApp.DbApp.Application.ActiveSheet Is Nothing Then
                    Return LastNothingResult(LocalizationManager.GetString(ActiveSheetIsNothing))
                End If
                Dim dbListObj As DbListObject = GetDbListObject(ListObject)
                If dbListObj Is Nothing Then
                    Return LastNothingResult(LocalizationManager.GetString(ListObjectNotFound))
                End If
                Return dbListObj(ParameterName)
            End Get
            Set(ByVal value As Object)
                If ListObject Is Nothing AndAlso ExcelApp.DbApp.Application.ActiveSheet Is Nothing Then
                    _LastResultMessage = LocalizationManager.GetString(ActiveSheetIsNothing)
                    Return
                End If
                Dim dbListObj As DbListObject = GetDbListObject(ListObject)
                If dbListObj Is Nothing Then
                    _LastResultMessage = LocalizationManager.GetString(ListObjectNotFound)
                    Return
                End If
                If Not dbListObj.CommandValues.ContainsKey(ParameterName) Then
                    _LastResultMessage = LocalizationManager.GetString(ParameterNotFound, ParameterName)
                    Return
                End If
                ResetLastResult()
                dbListObj(ParameterName) = value
                DbExcelEvents.DbRibbonUpdate.UpdateRibbon()
            End Set
        End Property

        ''' <summary>
        ''' Works like ParameterValue but on the text form held in CommandRibbonValue. The setter
        ''' requires the name to be a key of CommandValues.
        ''' </summary>
        Public Property ParameterRibbonValue(ByVal ListObject As Excel.ListObject, ByVal ParameterName As String) As String Implements IAddInUtilities.ParameterRibbonValue
            Get
                If ListObject Is Nothing AndAlso ExcelApp.DbApp.Application.ActiveSheet Is Nothing Then
                    Return LastEmptyResult(LocalizationManager.GetString(ActiveSheetIsNothing))
                End If
                Dim dbListObj As DbListObject = GetDbListObject(ListObject)
                If dbListObj Is Nothing Then
                    Return LastEmptyResult(LocalizationManager.GetString(ListObjectNotFound))
                End If
                Return dbListObj.CommandRibbonValue(ParameterName)
            End Get
            Set(ByVal value As String)
                If ListObject Is Nothing AndAlso ExcelApp.DbApp.Application.ActiveSheet Is Nothing Then
                    _LastResultMessage = LocalizationManager.GetString(ActiveSheetIsNothing)
                    Return
                End If
                Dim dbListObj As DbListObject = GetDbListObject(ListObject)
                If dbListObj Is Nothing Then
                    _LastResultMessage = LocalizationManager.GetString(ListObjectNotFound)
                    Return
                End If
                If Not dbListObj.CommandValues.ContainsKey(ParameterName) Then
                    _LastResultMessage = LocalizationManager.GetString(ParameterNotFound, ParameterName)
                    Return
                End If
                ResetLastResult()
                dbListObj.CommandRibbonValue(ParameterName) = value
                DbExcelEvents.DbRibbonUpdate.UpdateRibbon()
            End Set
        End Property

        'cursor
        Public Function AddTableCursor(Optional ByVal ListObject As Excel.ListObject = Nothing) As Boolean Implements IAddInUtilities.AddTableCursor
            ' Returns True once the table is found and RunAddTableCursor returns without an
            ' exception; nothing else is reported back from the cursor setup.
            If ListObject Is Nothing AndAlso ExcelApp.DbApp.Application.ActiveSheet Is Nothing Then
                Return LastBadResult(LocalizationManager.GetString(ActiveSheetIsNothing))
            End If
            Dim dbListObj As DbListObject = GetDbListObject(ListObject)
            If dbListObj Is Nothing Then
                Return LastBadResult(LocalizationManager.GetString(ListObjectNotFound))
            End If
            ExcelApp.DbApp.RunAddTableCursor(dbListObj)
            Return LastOkResult()
        End Function
        Public Function RemoveTableCursor(Optional ByVal ListObject As Excel.ListObject = Nothing) As Boolean Implements IAddInUtilities.RemoveTableCursor
            ' Mirrors AddTableCursor: True once the table is found and RunRemoveTableCursor
            ' returns.
            If ListObject Is Nothing AndAlso ExcelApp.DbApp.Application.ActiveSheet Is Nothing Then
                Return LastBadResult(LocalizationManager.GetString(ActiveSheetIsNothing))
            End If
            Dim dbListObj As DbListObject = GetDbListObject(ListObject)
            If dbListObj Is Nothing Then
                Return LastBadResult(LocalizationManager.GetString(ListObjectNotFound))
            End If
            ExcelApp.DbApp.RunRemoveTableCursor(dbListObj)
            Return LastOkResult()
        End Function

        Public Function MoveFirst(Optional ByVal ListObject As Excel.ListObject = Nothing) As Boolean Implements IAddInUtilities.MoveFirst
            If ListObject Is Nothing AndAlso ExcelApp.DbApp.Application.ActiveSheet Is Nothing Then
                Return LastBadResult(LocalizationManager.GetString(ActiveSheetIsNothing))
            End If
            Dim dbListObj As DbListObject = GetDbListObject(ListObject)
            If dbListObj Is Nothing Then
                Return LastBadResult(LocalizationManager.GetString(ListObjectNotFound))
            End If
            ' Cursor rows are 1-based. When UpdateCursorRow refuses the row, the method returns
            ' False but leaves LastResultMessage as "ok". That lets a script loop until False
            ' without treating the end of the table as an error. UpdateCursorRow also returns False
            ' when the move reloads no detail table, so the cursor row tells a refusal.
            If Not dbListObj.UpdateCursorRow(1) AndAlso dbListObj.CursorRow <> 1 Then
                Return LastBadResult(ResultOk)
            End If
            DbExcelEvents.DbRibbonUpdate.UpdateRibbon()
            Return LastOkResult()
        End Function
        Public Function MoveLast(Optional ByVal ListObject As Excel.ListObject = Nothing) As Boolean Implements IAddInUtilities.MoveLast
            If ListObject Is Nothing AndAlso ExcelApp.DbApp.Application.ActiveSheet Is Nothing Then
                Return LastBadResult(LocalizationManager.GetString(ActiveSheetIsNothing))
            End If
            Dim dbListObj As DbListObject = GetDbListObject(ListObject)
            If dbListObj Is Nothing Then
                Return LastBadResult(LocalizationManager.GetString(ListObjectNotFound))
            End If
            ' The target is the last list row. An empty table, with no DataBodyRange, returns
            ' False with "ok" without calling UpdateCursorRow. For a 25-row table the cursor goes
            ' to row 25. A second call also succeeds, because CursorRow already equals 25.
            If dbListObj.ListObject.DataBodyRange Is Nothing OrElse (Not dbListObj.UpdateCursorRow(dbListObj.ListObject.ListRows.Count) AndAlso dbListObj.CursorRow <> dbListObj.ListObject.ListRows.Count) Then
                Return LastBadResult(ResultOk)
            End If
            DbExcelEvents.DbRibbonUpdate.UpdateRibbon()
            Return LastOkResult()
        End Function
        Public Function MoveNext(Optional ByVal ListObject As Excel.ListObject = Nothing) As Boolean Implements IAddInUtilities.MoveNext
            If ListObject Is Nothing AndAlso ExcelApp.DbApp.Application.ActiveSheet Is Nothing Then
                Return LastBadResult(LocalizationManager.GetString(ActiveSheetIsNothing))
            End If
            Dim dbListObj As DbListObject = GetDbListObject(ListObject)
            If dbListObj Is Nothing Then
                Return LastBadResult(LocalizationManager.GetString(ListObjectNotFound))
            End If
            ' The target is the row after the cursor. At row 3 it tries 4; if the cursor stays at
            ' 3, 3 <> 4 gives False with "ok". On the last of 25 rows the target 26 is refused,
            ' which ends a loop such as Do While MoveNext.
            Dim row As Integer = dbListObj.CursorRow + 1
            If Not dbListObj.UpdateCursorRow(row) AndAlso dbListObj.CursorRow <> row Then
                Return LastBadResult(ResultOk)
            End If
            DbExcelEvents.DbRibbonUpdate.UpdateRibbon()
            Return LastOkResult()
        End Function
        Public Function MovePrevious(Optional ByVal ListObject As Excel.ListObject = Nothing) As Boolean Implements IAddInUtilities.MovePrevious
            If ListObject Is Nothing AndAlso ExcelApp.DbApp.Application.ActiveSheet Is Nothing Then
                Return LastBadResult(LocalizationManager.GetString(ActiveSheetIsNothing))
            End If
            Dim dbListObj As DbListObject = GetDbListObject(ListObject)
            If dbListObj Is Nothing Then
                Return LastBadResult(LocalizationManager.GetString(ListObjectNotFound))
            End If
            ' The target is the row before the cursor. At row 1 the target is 0, which is refused,
            ' so MovePrevious returns False with "ok" at the top of the table.
            Dim row As Integer = dbListObj.CursorRow - 1
            If Not dbListObj.UpdateCursorRow(row) AndAlso dbListObj.CursorRow <> row Then
                Return LastBadResult(ResultOk)
            End If
            DbExcelEvents.DbRibbonUpdate.UpdateRibbon()
            Return LastOkResult()
        End Function

        ''' <summary>
        ''' Adds the add-in's helper sheets to the workbook, defaulting to the active one. Only COM
        ''' errors are turned into a False result; other exceptions reach the caller.
        ''' </summary>
        Public Function InsertAddInSheets(Optional ByVal Workbook As Excel.Workbook = Nothing) As Boolean Implements IAddInUtilities.InsertAddInSheets
            If Workbook Is Nothing Then
                Workbook = ExcelApp.DbApp.Application.ActiveWorkbook
            End If
            If Workbook Is Nothing Then
                Return LastBadResult(LocalizationManager.GetString(ActiveWorkbookIsNothing))
            End If
            Try
                DbSheets.Insert(Workbook)
            Catch ex As COMException
                Return LastBadResult(ex.Message)
            End Try
            Return LastOkResult()
        End Function
        ''' <summary>
        ''' Removes the helper sheets. It uses the same workbook default and the same COM error
        ''' handling as InsertAddInSheets.
        ''' </summary>
        Public Function RemoveAddInSheets(Optional ByVal Workbook As Excel.Workbook = Nothing) As Boolean Implements IAddInUtilities.RemoveAddInSheets
            If Workbook Is Nothing Then
                Workbook = ExcelApp.DbApp.Application.ActiveWorkbook
            End If
            If Workbook Is Nothing Then
                Return LastBadResult(LocalizationManager.GetString(ActiveWorkbookIsNothing))
            End If
            Try
                DbSheets.Remove(Workbook)
            Catch ex As COMException
                Return LastBadResult(ex.Message)
            End Try
            Return LastOkResult()
        End Function

        ''' <summary>
        ''' Sets the workbook's Show state in DbSheets to True, making the helper sheets visible.
        ''' </summary>
        Public Function ShowAddInSheets(Optional ByVal Workbook As Excel.Workbook = Nothing) As Boolean Implements IAddInUtilities.ShowAddInSheets
            If Workbook Is Nothing Then
                Workbook = ExcelApp.DbApp.Application.ActiveWorkbook
            End If
            If Workbook Is Nothing Then
                Return LastBadResult(LocalizationManager.GetString(ActiveWorkbookIsNothing))
            End If
            Try
                DbSheets.Show(Workbook) = True
            Catch ex As COMException
                Return LastBadResult(ex.Message)
            End Try
            Return LastOkResult()
        End Function
        ''' <summary>
        ''' Sets the same Show state to False; apart from that, it matches ShowAddInSheets.
        ''' </summary>
        Public Function HideAddInSheets(Optional ByVal Workbook As Excel.Workbook = Nothing) As Boolean Implements IAddInUtilities.HideAddInSheets
            If Workbook Is Nothing Then
                Workbook = ExcelApp.DbApp.Application.ActiveWorkbook
            End If
            If Workbook Is Nothing Then
                Return LastBadResult(LocalizationManager.GetString(ActiveWorkbookIsNothing))
            End If
            Try
                DbSheets.Show(Workbook) = False
            Catch ex As COMException
                Return LastBadResult(ex.Message)
            End Try
            Return LastOkResult()
        End Function
        ''' <summary>
        ''' Passes the workbook to CleanDataSheets, which works on its data sheets. Only COM errors
        ''' become a False result.
        ''' </summary>
        Public Function CleanAddInSheets(Optional ByVal Workbook As Excel.Workbook = Nothing) As Boolean Implements IAddInUtilities.CleanAddInSheets
            If Workbook Is Nothing Then
                Workbook = ExcelApp.DbApp.Application.ActiveWorkbook
            End If
            If Workbook Is Nothing Then
                Return LastBadResult(LocalizationManager.GetString(ActiveWorkbookIsNothing))
            End If
            Try
                ExcelApp.DbApp.CleanDataSheets(Workbook)
            Catch ex As COMException
                Return LastBadResult(ex.Message)
            End Try
            Return LastOkResult()
        End Function

        'cmd
        Public Function RunCmd(ByVal Command As String) As Boolean Implements IAddInUtilities.RunCmd
            ' Runs a shell command with the active workbook's folder as its working directory. A
            ' workbook that was never saved has an empty Path.
            Dim wb As Excel.Workbook = ExcelApp.DbApp.Application.ActiveWorkbook
            If wb Is Nothing Then
                Return LastBadResult(LocalizationManager.GetString(ActiveWorkbookIsNothing))
            End If
            Dim workingDir As String = Nothing
            If wb IsNot Nothing Then
                workingDir = wb.Path
            End If
            Dim message As String = Nothing
            ' On failure the message starts with the command itself, then two carriage returns,
            ' then the helper's output, so the caller can see what was run.
            If Not ExecuteHelper.ExecuteCmd(Command, workingDir, message) Then
                Return LastBadResult(Command & vbCr & vbCr & message)
            End If
            Return LastOkResult()
        End Function

        'misc
        Public Function CopyAndInsertRows(Optional ByVal Range As Excel.Range = Nothing) As Boolean Implements IAddInUtilities.CopyAndInsertRows
            ' Uses the table-views application object, not ExcelApp.DbApp. With no Range it falls
            ' back to the current selection, which must be a Range and not, for example, a chart
            ' or shape.
            Dim app As Excel.Application = TableViews.DvExcelEvents.DvRibbonUpdate.Application
            If Range Is Nothing Then
                If app.ActiveWorkbook Is Nothing Then
                    Return LastBadResult(LocalizationManager.GetString(ActiveWorkbookIsNothing))
                End If
                If app.Selection Is Nothing Then
                    Return LastBadResult(LocalizationManager.GetString(SelectionIsNothing))
                End If
                If Not TypeOf app.Selection Is Excel.Range Then
                    Return LastBadResult(LocalizationManager.GetString(SelectionIsNotRange))
                End If
                Range = CType(app.Selection, Excel.Range)
            End If
            ' Returns True once CopyAndInsertRows returns, and refreshes only the table-views
            ' ribbon, not the add-in's main ribbon.
            TableViews.DvApp.CopyAndInsertRows(Range)
            TableViews.DvExcelEvents.DvRibbonUpdate.UpdateRibbon()
            Return LastOkResult()
        End Function

        Public Function ActivateTab() As Boolean Implements IAddInUtilities.ActivateTab
            ' Brings the add-in's ribbon tab to the front and always returns True.
            DbExcelEvents.DbRibbonUpdate.ActivateTab()
            Return LastOkResult()
        End Function

        Public ReadOnly Property Options As ISaveToDBOptions Implements IAddInUtilities.Options
            Get
                ' Returns the options instance created with this object, typed as
                ' ISaveToDBOptions, so every call reaches the same object.
                Return _Options
            End Get
        End Property
    End Class
End Namespace
