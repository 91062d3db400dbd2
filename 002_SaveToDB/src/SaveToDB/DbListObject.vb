' Wraps one Excel table or pivot table with the connection details the add-in uses to reload it
' and save its changes. The constructors copy the Excel object's query table or pivot cache
' connection and command text. The Update methods keep the last known name, sheet and address
' current, so the object can still be found after Excel deletes or renames it. A cursor row tracks
' the selected data row and writes it to a named cursor cell. Field cells named
' "field_<table>_<column>" are filled from that row, and parameter queries are reloaded with them.
' Query table refresh events save pending changes first, and they restore file paths and password
' protection around Excel's refresh.
#Region "Imports"

Imports System
Imports System.Data
Imports System.Globalization
Imports System.Collections
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text
Imports System.Data.OleDb
Imports System.Diagnostics
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Core
Imports Galtario.Core
Imports Galtario.Data
Imports Galtario.ExcelCore
#End Region

Namespace SaveToDB
''' <summary>
''' Extends the Excel ListObject and PivotTable classes to store information about the connection
''' used to fill a list object or pivot table.
''' </summary>
''' <remarks></remarks>
Partial Friend Class DbListObject
    Inherits DbConnectedObjectInfo

    ''' <summary>
    ''' Declared WithEvents, so QueryTable_BeforeRefresh and QueryTable_AfterRefresh fire only for
    ''' the query table last assigned here. Pivot tables never assign it.
    ''' </summary>
    Private WithEvents QueryTable As QueryTable
    Private _ListObject As ListObject
    Private _PivotTable As PivotTable
    ''' <summary>
    ''' Raw connection string as Excel holds it, which may be password-protected.
    ''' CheckCommandTextChange compares it with the live string to detect edits made in Excel.
    ''' </summary>
    Private SourceConnectionString As String
    Private _LastListObjectName As String
    Private _LastSheetName As String
    Private _LastAddress As String
    ''' <summary>
    ''' Whether a database query table was found at construction. Once CheckCommandTextChange sees
    ''' the query table gone, it becomes False, and later checks return early.
    ''' </summary>
    Private HasDatabaseQueryTableCurrent As Boolean
    Private _IsEditable As Boolean

    Shared Sub New()
        DebugEvents = New BooleanSwitch("DebugDbListObject", "Debug DbListObject")
    End Sub

    Friend ReadOnly Property ListObject As ListObject
        Get
            Return _ListObject
        End Get
    End Property

    Friend ReadOnly Property PivotTable As PivotTable
        Get
            Return _PivotTable
        End Get
    End Property

    Friend ReadOnly Property Name As String
        Get
            ' Reading Name on a table that Excel has deleted throws a COMException, so the last
            ' recorded name is returned instead.
            If _ListObject IsNot Nothing Then
                Try
                    Return _ListObject.Name
                Catch ex As Runtime.InteropServices.COMException
                    Return _LastListObjectName
                End Try
            ElseIf _PivotTable IsNot Nothing Then
                Return PivotTable.Name
            Else
                Return Nothing
            End If
        End Get
    End Property

    Friend ReadOnly Property Range As Range
        Get
            ' Prefers the list object's full range. For a pivot table it is TableRange1, which
            ' excludes the page field area. Any COM failure, such as a deleted object, yields
            ' Nothing.
            Try
                If _ListObject IsNot Nothing Then
                    Return _ListObject.Range
                End If
                If _PivotTable IsNot Nothing Then
                    Return _PivotTable.TableRange1
                End If
                Return Nothing
            Catch ex As Runtime.InteropServices.COMException
                Return Nothing
            End Try
        End Get
    End Property

    Friend ReadOnly Property Worksheet As Worksheet
        Get
            If _ListObject IsNot Nothing Then
                Return CType(_ListObject.Parent, Worksheet)
            ElseIf _PivotTable IsNot Nothing Then
                Return CType(_PivotTable.Parent, Worksheet)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Friend Shared Property DebugEvents As BooleanSwitch

    Friend Function DebugName() As String
        Dim ws As Worksheet = Worksheet
        ' Builds a label such as "DbListObject(Book1.xlsx, Sheet1, Table1)" for debug output. It
        ' reads Worksheet, so a list object or pivot table must be set.
        Return String.Format(CultureInfo.InvariantCulture, "DbListObject({0}, {1}, {2})", CType(ws.Parent, Workbook).Name, ws.Name, Name)
    End Function

    Friend Sub New(lo As ListObject, dbWorkbook As DbWorkbook)
        MyBase.New(dbWorkbook)
        CopyFromExcelListObject(lo)
    End Sub

    ''' <summary>
    ''' Only this overload recomputes the editable flag after copying connection settings. The pivot
    ''' table overload leaves it unset, and UpdateIsEditable would return False for a pivot anyway.
    ''' </summary>
    Friend Sub New(lo As ListObject, dbWorkbook As DbWorkbook, connectionInfo As DbConnectedObjectInfo, isCrossCopy As Boolean)
        MyBase.New(dbWorkbook)
        CopyFromExcelListObject(lo)
        CopyFromConnectedObject(connectionInfo, isCrossCopy)
        UpdateIsEditable()
    End Sub

    Friend Sub New(pt As PivotTable, dbWorkbook As DbWorkbook)
        MyBase.New(dbWorkbook)
        CopyFromExcelPivotTable(pt)
    End Sub

    Friend Sub New(pt As PivotTable, dbWorkbook As DbWorkbook, connectionInfo As DbConnectedObjectInfo, isCrossCopy As Boolean)
        MyBase.New(dbWorkbook)
        CopyFromExcelPivotTable(pt)
        CopyFromConnectedObject(connectionInfo, isCrossCopy)
    End Sub

    Private Sub CopyFromExcelListObject(lo As ListObject)
        Dim ws As Worksheet = lo.Parent
        TableType = ExcelTableType.Table
        ' _ListObject must be set before HasDatabaseQueryTable is read, because that property
        ' checks which Excel object is held.
        _ListObject = lo
        _Workbook = ws.Parent
        _LastSheetName = ws.Name
        _LastListObjectName = lo.Name
        _LastAddress = lo.Range.Address

        HasDatabaseQueryTableCurrent = HasDatabaseQueryTable
        If HasDatabaseQueryTableCurrent Then
            Dim qt As QueryTable = lo.QueryTable
            QueryTable = qt
            ' Connection is a variant array in Excel. ToString gives the joined connection string,
            ' which is stored raw in SourceConnectionString.
            Dim connString As String = qt.Connection.ToString
            CommandText = CStr(qt.CommandText)
            ' The query table may hold a protected password; Connection keeps the plain one.
            Connection.ExcelConnectionString = PasswordProtection.UnprotectConnectionString(connString)
            SourceConnectionString = connString
        End If
    End Sub

    Private Sub CopyFromExcelPivotTable(pt As PivotTable)
        Dim ws As Worksheet = pt.Parent
        TableType = ExcelTableType.PivotTable
        _PivotTable = pt
        _Workbook = ws.Parent
        _LastSheetName = ws.Name
        ' Pivot tables can throw COM errors while they are being rebuilt. The name and address
        ' then keep whatever was read before the failure.
        Try
            _LastListObjectName = pt.Name
            ' TableRange2 is read first as a fallback, then replaced by TableRange1 whenever that
            ' range exists.
            _LastAddress = pt.TableRange2.Address
            Dim rng As Range = pt.TableRange1
            If rng IsNot Nothing Then
                _LastAddress = rng.Address
            End If
        Catch ex As Runtime.InteropServices.COMException
        End Try

        HasDatabaseQueryTableCurrent = HasDatabaseQueryTable
        If HasDatabaseQueryTableCurrent Then
            Dim ptc As PivotCache = pt.PivotCache
            Dim connString As String = ptc.Connection.ToString
            CommandText = ptc.CommandText
            ' The pivot cache connection is stored unchanged. Unlike the list object path, no
            ' password unprotection is applied here.
            Connection.ExcelConnectionString = connString
            SourceConnectionString = connString
        End If
    End Sub

    Friend Sub AddInRemoved()
        ' Clears every save procedure and handler so the table acts as read-only. HandlersLoaded
        ' is set to True so that the emptied handler list counts as already loaded.
        InsertProcedure = Nothing
        UpdateProcedure = Nothing
        DeleteProcedure = Nothing
        EditProcedureType = Nothing
        InsertProcedureType.TypeName = Nothing
        UpdateProcedureType.TypeName = Nothing
        DeleteProcedureType.TypeName = Nothing
        IsEditable = False
        _Handlers.Clear()
        HandlersLoaded = True
    End Sub

    Friend Shared Function GetIndexName(pt As PivotTable) As String
        Dim ws As Worksheet = pt.Parent
        Return GetIndexName(pt, ws.Name)
    End Function

    Friend Shared Function GetIndexName(pt As PivotTable, sheetName As String) As String
        ' Pivot table names are unique only within a sheet, so the sheet name is prefixed. For
        ' example, "Sheet1" and "PivotTable1" give "Sheet1:PivotTable1".
        Return sheetName & ":" & pt.Name
    End Function

    Friend ReadOnly Property IndexName As String
        Get
            ' Table names are unique across a workbook, so a list object's index is its bare name.
            If _ListObject IsNot Nothing Then
                Return _ListObject.Name
            ElseIf _PivotTable IsNot Nothing Then
                Return GetIndexName(_PivotTable, Worksheet.Name)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Friend ReadOnly Property LastIndexName As String
        Get
            If IsPivotTable Then
                ' Same "sheet:name" format as GetIndexName, but built from the stored names. It
                ' still works after the pivot table is gone.
                Return _LastSheetName & ":" & _LastListObjectName
            Else
                Return _LastListObjectName
            End If
        End Get
    End Property

    Friend Property LastListObjectName As String
        Get
            Return _LastListObjectName
        End Get
        Private Set(value As String)
            ' On a rename, the named cells and task panes tied to the old table name are moved to
            ' the new one before the stored name changes. This is skipped when no earlier name
            ' exists.
            If Not String.Equals(_LastListObjectName, value) Then
                If _ListObject IsNot Nothing AndAlso Not String.IsNullOrEmpty(_LastListObjectName) Then
                    DbNamedCells.RenameTableNames(ListObject, _LastListObjectName, False)
                    TaskPaneManager.ListObjectRename(ListObject, _LastListObjectName)
                End If
                TableViews.DvApp.RenameListObject(ListObject, _LastListObjectName)
                _LastListObjectName = value
            End If
        End Set
    End Property

    Friend ReadOnly Property LastAddress As String
        Get
            Return _LastAddress
        End Get
    End Property

    Friend Property LastSheetName As String
        Get
            Return _LastSheetName
        End Get
        Private Set(value As String)
            ' A move between sheets is reported to the change cache only for editable tables. When
            ' no sheet name is stored yet, the new value is not stored either.
            If Not String.IsNullOrEmpty(_LastSheetName) AndAlso Not String.Equals(_LastSheetName, value) Then
                If _IsEditable Then
                    DbChangeCache.ListObjectSheetMove(Me, _LastSheetName, value)
                End If
                _LastSheetName = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Re-binds to a possibly new ListObject instance after Excel events. The property setters run
    ''' their rename and sheet-move side effects in the order name, then sheet.
    ''' </summary>
    Friend Sub UpdateListObjectData(lo As ListObject)
        _ListObject = lo
        ' QueryTable is reassigned so the WithEvents handlers follow the current query table.
        If HasDatabaseQueryTable Then QueryTable = lo.QueryTable
        LastListObjectName = lo.Name
        _LastAddress = lo.Range.Address
        LastSheetName = Worksheet.Name
    End Sub

    Friend Sub UpdateListObjectData(pt As PivotTable)
        _PivotTable = pt
        ' The sheet is updated before the pivot's own properties are read, so a COM failure in the
        ' Try still leaves the sheet name current.
        LastSheetName = Worksheet.Name
        Try
            LastListObjectName = pt.Name
            _LastAddress = pt.TableRange2.Address
            Dim rng As Range = pt.TableRange1
            If rng IsNot Nothing Then
                _LastAddress = rng.Address
            End If
        Catch ex As Runtime.InteropServices.COMException
            ' The address is cleared when the pivot ranges cannot be read, unlike UpdateAddress,
            ' which keeps the old address.
            _LastAddress = Nothing
        End Try
    End Sub

    Friend Sub UpdateSheetName()
        LastSheetName = Worksheet.Name
    End Sub

    Friend Sub UpdateAddress(lo As ListObject)
        _ListObject = lo
        _LastAddress = lo.Range.Address
    End Sub

    Friend Sub UpdateAddress(pt As PivotTable)
        _PivotTable = pt
        Try
            _LastAddress = pt.TableRange2.Address
            Dim rng As Range = pt.TableRange1
            If rng IsNot Nothing Then
                _LastAddress = rng.Address
            End If
        Catch ex As Runtime.InteropServices.COMException
        End Try
    End Sub

    Friend Sub ListObjectRemove()
        ' Uses the last recorded name because the Excel table may already be deleted when this
        ' runs. Saved data, cursor, task panes and views are all dropped by that name.
        DbChangeCache.RemoveSavedData(Me)
        DbCursor.RemoveTableCursorByName(Workbook, _LastListObjectName)
        TaskPaneManager.RemoveListObject(Workbook, _LastListObjectName)
        TableViews.DvApp.RemoveListObject(Workbook, _LastListObjectName)
    End Sub

    Friend ReadOnly Property IsAlive As Boolean
        Get
            ' A deleted COM object throws on property access, so a COMException means the table no
            ' longer exists.
            Try
                If _ListObject IsNot Nothing AndAlso _ListObject.Name IsNot Nothing Then
                    Return True
                End If
                If _PivotTable IsNot Nothing AndAlso _PivotTable.Name IsNot Nothing Then
                    Return True
                End If
                Return False
            Catch ex As Runtime.InteropServices.COMException
                Return False
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property ObjectSaveKey As String
        Get
            Dim key As String = MyBase.ObjectSaveKey
            ' A base key of "." is replaced by the table name, so each table gets its own save
            ' key.
            If String.Equals(key, ".", StringComparison.Ordinal) Then
                key = _LastListObjectName
            End If
            Return key
        End Get
    End Property

    Friend ReadOnly Property HasDatabaseQueryTable As Boolean
        Get
            If _ListObject IsNot Nothing Then
                Return ListObjectExtensions.HasDatabaseQueryTable(_ListObject)
            ElseIf _PivotTable IsNot Nothing Then
                Return PivotTableExtensions.HasDatabaseQueryTable(_PivotTable)
            Else
                Return False
            End If
        End Get
    End Property

    Friend Sub UpdateIsEditable()
        ' Pivot tables are never editable themselves. A list object is editable when the change
        ' cache holds data for it or when it is saved by merge.
        _IsEditable = Not IsPivotTable AndAlso (DbChangeCache.HasData(Me) OrElse IsSavedByMerge)
    End Sub

    Friend Property IsEditable As Boolean
        Get
            ' Reads the flag from the connected object, so a pivot table reports the editability
            ' of its base table. The setter writes this instance's own flag.
            Return ConnectedObject._IsEditable
        End Get
        Set(value As Boolean)
            _IsEditable = value
        End Set
    End Property

    Friend ReadOnly Property IsMergeable As Boolean
        Get
            ' AndAlso binds tighter than OrElse, so the merge connection string and merge object
            ' name count together as one alternative. The others are a database table or an insert
            ' procedure.
            Return Not ConnectedObject.IsPivotTable AndAlso (ObjectType.IsDbTable OrElse Not String.IsNullOrEmpty(InsertProcedure) OrElse Not String.IsNullOrEmpty(MergeConnectionString) AndAlso Not String.IsNullOrEmpty(MergeObjectName))
        End Get
    End Property

    Friend ReadOnly Property IsConnectedTable As Boolean
        Get
            ' Checks this object's own connection, while IsSaveToDbTable checks the connected
            ' object's connection, which for a pivot table is its base table.
            Return Connection.Provider.Server.IsSaveToDB
        End Get
    End Property

    Friend ReadOnly Property IsSaveToDbTable As Boolean
        Get
            Return ConnectedObject.Connection.Provider.Server.IsSaveToDB
        End Get
    End Property

    Private _ConnectedObjectCalculated As Boolean = False
    Private _ConnectedListObject As DbListObject

    ''' <summary>
    ''' Clears the cached lookup so that the next ConnectedObject call searches again for the pivot
    ''' table's base list object.
    ''' </summary>
    Friend Sub ResetConnectedObject()
        _ConnectedListObject = Nothing
        _ConnectedObjectCalculated = False
    End Sub

    Friend ReadOnly Property ConnectedObject As DbListObject
        Get
            ' List objects are their own connected object. For a pivot table, the source list
            ' object is looked up once and cached.
            If Not IsPivotTable Then
                Return Me
            End If
            If Not _ConnectedObjectCalculated Then
                ' The flag is set before the lookup, so a pivot with no base table is not searched
                ' again until ResetConnectedObject runs.
                _ConnectedObjectCalculated = True
                Dim lo As ListObject = PivotTableExtensions.BaseListObject(PivotTable)
                If lo IsNot Nothing Then
                    _ConnectedListObject = DbListObjects.GetDbListObject(lo)
                End If
            End If
            If _ConnectedListObject IsNot Nothing Then
                Return _ConnectedListObject
            Else
                Return Me
            End If
        End Get
    End Property

    Friend Function HasChanges() As Boolean
        ' Change tracking, saving and SQL generation all go through ConnectedObject, so a pivot
        ' table acts on its base table's changes.
        Return DbChangeCache.HasChanges(ConnectedObject)
    End Function

    Friend Function SaveChanges(contextValues As IDictionary(Of String, Object), byMerge As Boolean) As Boolean
        ' Command parameter values are merged into the caller's dictionary before saving, so the
        ' save sees them as context values.
        UpdateContextValues(contextValues)
        Return DbChangeCache.SaveChanges(ConnectedObject, contextValues, byMerge)
    End Function

    Friend Function GetSaveChangesSQL(contextValues As IDictionary(Of String, Object), byMerge As Boolean) As String
        UpdateContextValues(contextValues)
        Return DbChangeCache.GetSaveChangesSQL(ConnectedObject, contextValues, byMerge)
    End Function

    Private Sub UpdateContextValues(contextValues As IDictionary(Of String, Object))
        Dim sd As DbListObject = ConnectedObject
        ' Only routine, code, custom code, HTTP and text object types copy their command values.
        ' An existing key in contextValues is overwritten with the command value.
        If sd.ObjectType.IsDbRoutine OrElse sd.ObjectType.IsDbCode OrElse sd.ObjectType.IsDbCustomCode OrElse sd.ObjectType.IsHttp OrElse sd.ObjectType.IsText Then
            For Each kv As KeyValuePair(Of String, Object) In sd.CommandValues
                contextValues(kv.Key) = kv.Value
            Next
        End If
        sd = Nothing
    End Sub

    Friend ReadOnly Property CanHasValidation As Boolean
        Get
            If ObjectType.IsHttp OrElse ObjectType.IsText Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Friend Property LastLoadFormatDate As DateTime

    Friend Property RowCount As Integer

    ''' <summary>
    ''' Detects inserted or deleted rows by comparing the stored RowCount with the current ListRows
    ''' count. Only an increase triggers formula filling and an insert-style cursor shift.
    ''' </summary>
    Friend Sub CheckRowAddDelete(target As Range)
        If _ListObject Is Nothing Then Return

        If ListObject.DataBodyRange Is Nothing Then
            Dim insertRowRange As Range = ListObject.InsertRowRange
        End If

        Dim count As Integer = ListObject.ListRows.Count
        Dim isInsert As Boolean = False

        ' A drop in rows is treated as a deletion, a rise as an insertion, and an unchanged count
        ' returns without touching the cursor.
        If RowCount > count Then
            RowCount = count
        ElseIf RowCount < count Then
            RowCount = count
            FillFormulas(Me, target)
            isInsert = True
        Else
            Return
        End If

        CheckRowAddDeleteCursor(target, isInsert)
    End Sub

    ''' <summary>
    ''' Resynchronizes RowCount without filling formulas. It only pulls the cursor back when it
    ''' points past the new last row.
    ''' </summary>
    Friend Sub CheckTableRows()
        If _ListObject Is Nothing Then Return

        Dim count As Integer = ListObject.ListRows.Count

        If RowCount > count Then
            RowCount = count
        ElseIf RowCount < count Then
            RowCount = count
        Else
            Return
        End If

        ' When CursorRow equals RowCount, UpdateCursorRow returns at once because the row is
        ' unchanged. Only a cursor beyond the last row actually moves.
        If CursorRow >= RowCount Then
            UpdateCursorRow(RowCount)
        End If
    End Sub

    Private Shared Sub FillFormulas(sd As DbListObject, target As Range)
        ' Reads FormulaColumns first, which loads the formula columns on first use.
        If sd.FormulaColumns.Count = 0 Then Return

        Dim lo As ListObject = sd.ListObject
        If lo Is Nothing Then Return

        Dim dataRange As Range = lo.DataBodyRange
        If dataRange Is Nothing Then Return

        Dim columnIndexes As IDictionary(Of String, Integer) = ListObjectExtensions.GetColumnNumbers(lo)
        Dim app As Excel.Application = lo.Application

        Dim control As CommandBarControl
        ' The command bar control to run depends on whether the changed range starts on the first
        ' data row.
        If target.Row = dataRange.Row Then
            control = app.CommandBars.FindControl(, 867)
        Else
            control = app.CommandBars.FindControl(, 372)
        End If
        If control Is Nothing Then Return

        Dim isPrepared As Boolean = False
        Dim enableEvents As Boolean, screenUpdating As Boolean
        Dim activeCell As Range = Nothing
        Dim selection As Range = Nothing

        ' Errors are ignored from here on so that a failing column cannot skip the restore of
        ' selection, events and screen updating at the end.
        On Error Resume Next

        Dim columnNumber As Integer
        For Each columnName As String In sd.FormulaColumns
            If columnIndexes.TryGetValue(columnName, columnNumber) Then
                Dim column As Range = dataRange.Columns(columnNumber)
                ' Application state is captured and suppressed only once, when the first formula
                ' column is found. No matching column means nothing is changed or restored.
                If Not isPrepared Then
                    isPrepared = True
                    activeCell = app.ActiveCell
                    selection = app.Selection
                    enableEvents = app.EnableEvents
                    screenUpdating = app.ScreenUpdating
                    If screenUpdating Then
                        ApplicationExtensions.ScreenUpdatingLogged(app, "FillFormulas", False)
                    End If
                    If enableEvents Then
                        app.EnableEvents = False
                    End If
                End If
                ' The control acts on the current selection, so each formula column is selected
                ' before the control runs.
                column.Select()
                control.Execute()
            End If
        Next

        If isPrepared Then
            ' Goto returns to the saved active cell, and the saved selection is then reselected on
            ' top of it.
            app.Goto(activeCell)
            If selection IsNot Nothing Then
                selection.Select()
            End If
            If enableEvents Then
                app.EnableEvents = enableEvents
            End If
            If screenUpdating Then
                ApplicationExtensions.ScreenUpdatingLogged(app, "FillFormulas", screenUpdating)
            End If
        End If
    End Sub

    Friend Property CursorRow As Integer

    ''' <summary>
    ''' Starts at -1 and is compared with DbNamedCells.Version. The cursor cell and field names are
    ''' re-read only when that version differs.
    ''' </summary>
    Private CursorDataVersion As Integer = -1

    Friend Property CursorCell As Range

    Private _CursorFieldNames As IList(Of String)

    Friend ReadOnly Property CursorFieldNames As IList(Of String)
        Get
            ' Each read reloads the names when the named cell version has changed, so callers
            ' always see the current list.
            LoadCursorFields()
            Return _CursorFieldNames
        End Get
    End Property

    Private Sub LoadCursorFields()
        If DbNamedCells.Version <> CursorDataVersion Then
            CursorDataVersion = DbNamedCells.Version
            CursorCell = DbNamedCells.GetCursorCell(ListObject)
            _CursorFieldNames = DbNamedCells.GetListObjectFieldCellNames(ListObject)
        End If
    End Sub

    Friend Sub CheckRowAddDeleteCursor(target As Range, isInsert As Boolean)
        If _ListObject Is Nothing Then Return

        ' Converts the sheet row to a 1-based data row. For example, a range starting at sheet row
        ' 5 with headers gives firstRow 6, and a target at row 8 gives row 3.
        Dim firstRow As Integer = ListObject.Range.Row + If(ListObject.ShowHeaders, 1, 0)
        Dim row As Integer = target.Row - firstRow + 1
        Dim newRow As Integer = CursorRow

        ' Only a cursor at or below the changed rows moves. Rows changed below the cursor leave it
        ' in place.
        If CursorRow >= row Then
            If isInsert Then
                ' Inserting shifts the cursor down by the number of inserted rows. For example,
                ' cursor 5 and 2 rows inserted at row 3 gives 7.
                newRow = CursorRow + target.Rows.Count
            ElseIf RowCount = 0 Then
                newRow = 1
            ElseIf row > RowCount Then
                newRow = RowCount
            ElseIf row + target.Rows.Count > CursorRow Then
                newRow = row
            Else
                ' A deletion entirely above the cursor shifts it up. For example, cursor 5 with
                ' rows 2 and 3 deleted gives 5 - 2 = 3.
                newRow = CursorRow - target.Rows.Count
            End If
        End If

        UpdateCursorRow(newRow)
    End Sub

    Friend Sub UpdateCursorAfterReload(forceReloadDetails As Boolean)
        If _ListObject Is Nothing Then Return

        FindCursorCell()

        ' When the active cell is inside this table, the cursor follows it. Otherwise the cursor
        ' resets to the first data row.
        Dim lo As ListObject = Application.ActiveCell.ListObject
        Dim row As Integer

        If lo Is Nothing OrElse lo.Name <> ListObject.Name Then
            row = 1
        Else
            ' For example, a range at sheet row 5 with headers and an active cell at row 7 gives 7
            ' - 5 + 0 = 2. Without headers it gives 3.
            row = Application.ActiveCell.Row - ListObject.Range.Row + If(ListObject.ShowHeaders, 0, 1)
        End If

        ' Reset to 0 so the following UpdateCursorRow call never sees the same row and always
        ' rewrites the cursor cell and field cells.
        CursorRow = 0
        UpdateCursorRow(row, forceReloadDetails)
    End Sub

    Friend Function UpdateCursorRow(row As Integer) As Boolean
        Return UpdateCursorRow(row, False)
    End Function

    Friend Function UpdateCursorRow(row As Integer, forceReloadDetails As Boolean) As Boolean
        If _ListObject Is Nothing Then Return False
        ' Returns False without changing anything when the row is outside 1 to the current row
        ' count, or when it equals the current cursor.
        If row < 1 OrElse row > _ListObject.ListRows.Count Then Return False
        If CursorRow = row Then Return False

        CursorRow = row

        If CursorCell IsNot Nothing Then
            Dim app As Excel.Application = Application
            Dim enableEvents As Boolean = app.EnableEvents
            ' Events are suspended so that writing the cursor number does not fire the add-in's
            ' own change handlers.
            If enableEvents Then app.EnableEvents = False
            Try
                CursorCell.Value = CursorRow
            Catch ex As Runtime.InteropServices.COMException
                ' The stored cell may refer to a range that no longer exists. The name is resolved
                ' again and the write is retried once, and after a second failure the cursor cell
                ' is dropped.
                FindCursorCell()
                If CursorCell IsNot Nothing Then
                    Try
                        CursorCell.Value = CursorRow
                    Catch ex2 As Runtime.InteropServices.COMException
                        CursorCell = Nothing
                    End Try
                End If
            Finally
                If enableEvents Then app.EnableEvents = enableEvents
            End Try
            UpdateCursorScreen()
        End If

        ' The return value comes from the field cell update: True only when parameter queries were
        ' reloaded.
        Return ChangeCursorFields(forceReloadDetails)
    End Function

    Private IsEmptyRow As Boolean

    Private Sub UpdateCursorScreen()
        ' A row counts as empty when the table has no data body or when the first column of the
        ' cursor row holds no value.
        Dim emptyRow As Boolean = ListObject.DataBodyRange Is Nothing OrElse CType(ListObject.ListRows(CursorRow).Range.Columns(1), Range).Value Is Nothing

        ' Runs when entering or leaving an empty row, since IsEmptyRow keeps the previous state.
        ' It briefly enables screen updating and then restores the prior setting.
        If IsEmptyRow OrElse emptyRow Then
            IsEmptyRow = emptyRow
            Dim screenUpdating As Boolean = Application.ScreenUpdating
            Try
                Application.ScreenUpdating = True
            Catch ex As Runtime.InteropServices.COMException
            Finally
                If Not screenUpdating Then Application.ScreenUpdating = screenUpdating
            End Try
        End If
    End Sub

    Friend Sub FindCursorCell()
        If _ListObject Is Nothing Then Return
        CursorCell = DbNamedCells.GetCursorCell(ListObject)
    End Sub

    Friend Function ChangeCursorFields(forceReloadDetails As Boolean) As Boolean
        If _ListObject Is Nothing Then Return False
        ' Reading CursorFieldNames here also loads _CursorFieldNames, which the private overload
        ' then uses directly.
        If CursorFieldNames.Count = 0 Then Return False

        Dim changedValues As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        ChangeCursorFields(changedValues, forceReloadDetails)

        If changedValues.Count = 0 Then Return False

        Dim isReloaded As Boolean = False
        ' The collected named cell values are passed as parameters to reload dependent parameter
        ' queries on this worksheet.
        Return DbDataTable.ReloadParameterQueries(Worksheet, changedValues, isReloaded)
    End Function

    Private Function ChangeCursorFields(changedValues As IDictionary(Of String, Object), forceReloadDetails As Boolean) As Boolean
        ' GetRowValues returns a 1-based array, so values(1, column) is the cursor row's value in
        ' that column.
        Dim values As Object(,) = GetRowValues(ListObject, CursorRow)
        Dim changedRange As Range = Nothing
        ' Field cell names have the form "field_<table>_<column>". Cutting the prefix leaves a key
        ' for ColumnNumbers, which also holds space-free aliases. For example,
        ' "field_Orders_CustomerId" matches a column headed "Customer Id".
        Dim prefix As String = "field_" & ListObject.Name & "_"
        Dim numbers As IDictionary(Of String, Integer) = ColumnNumbers
        Dim maxFields As Integer = If(isXE, 10, Integer.MaxValue)
        Dim fieldCount As Integer = 0

        Dim app As Excel.Application = Application
        Dim ws As Worksheet = Worksheet
        Dim enableEvents As Boolean = app.EnableEvents
        Dim isFirstChange As Boolean = True
        Dim screenUpdating As Boolean = app.ScreenUpdating

        Try
            ' Iterates over a copy because names that no longer resolve are removed from the list
            ' inside the loop.
            For Each cellName As String In _CursorFieldNames.ToArray()
                Dim fieldName As String = cellName.Substring(prefix.Length)
                Dim column As Integer
                If numbers.TryGetValue(fieldName, column) Then
                    fieldCount += 1

                    Dim cell As Range = Nothing
                    Try
                        ' A sheet-level name is tried first, then the workbook's name of
                        ' this table's workbook, active or not.
                        cell = ws.Range(cellName)
                    Catch ex As Runtime.InteropServices.COMException
                        Try
                            cell = Workbook.Names.Item(cellName).RefersToRange
                        Catch ex2 As Runtime.InteropServices.COMException
                            _CursorFieldNames.Remove(cellName)
                            Continue For
                        End Try
                    End Try

                    Dim newValue As Object = values(1, column)
                    Dim cellValue As Object = cell.Value

                    ' Fields beyond the limit still receive a cell value, but they are kept out of
                    ' changedValues and changedRange below.
                    If fieldCount > maxFields Then
                        newValue = "Not licensed"
                    End If

                    ' Values are compared as strings. An unchanged cell is still reported when
                    ' forceReloadDetails is set, so dependent queries reload anyway.
                    If CStr(cellValue) = CStr(newValue) Then
                        If forceReloadDetails Then
                            If changedRange Is Nothing Then
                                changedRange = cell
                            Else
                                changedRange = app.Union(changedRange, cell)
                            End If
                            changedValues(cellName) = newValue
                        End If
                    Else
                        ' Events and screen updating are switched off only at the first real
                        ' change. The Finally block restores them only if that happened.
                        If isFirstChange Then
                            isFirstChange = False
                            If enableEvents Then app.EnableEvents = False
                            app.ScreenUpdating = False
                        End If

                        ' For text containing a line feed, the cell's wrap setting is read first
                        ' and put back after the write when it was off.
                        If newValue IsNot Nothing AndAlso TypeOf newValue Is String AndAlso CStr(newValue).IndexOf(ControlChars.Lf) >= 0 Then
                            Dim wrapText As Boolean = CBool(cell.WrapText)
                            cell.Value = newValue
                            If Not wrapText Then cell.WrapText = wrapText
                        Else
                            cell.Value = newValue
                        End If

                        If fieldCount <= maxFields Then
                            If changedRange Is Nothing Then
                                changedRange = cell
                            Else
                                changedRange = app.Union(changedRange, cell)
                            End If
                            changedValues(cellName) = newValue
                        End If
                    End If
                End If
            Next
        Finally
            If enableEvents AndAlso Not isFirstChange Then app.EnableEvents = enableEvents
            If Not isFirstChange Then
                If screenUpdating Then app.ScreenUpdating = screenUpdating
            End If
        End Try

        If changedRange Is Nothing Then Return False

        ' Other named cells inside the changed range are added with their current values, without
        ' replacing the values already collected.
        Dim cellNames As IList(Of String) = DbNamedCells.GetCellNames(changedRange)
        For Each namedCell As String In cellNames
            If Not changedValues.ContainsKey(namedCell) Then
                changedValues(namedCell) = ws.Range(namedCell).Value
            End If
        Next

        Return True
    End Function

    Friend Shared Function GetRowValues(lo As ListObject, row As Integer) As Object(,)
        Dim values As Object(,)
        Dim dataRange As Range = lo.DataBodyRange

        ' A single-cell Range.Value is a scalar, not an array, so a 2-by-2 array is built by hand.
        ' Its (1,1) slot matches the 1-based layout of multi-column results.
        If lo.ListColumns.Count = 1 Then
            values = New Object(1, 1) {}
            If dataRange IsNot Nothing Then
                values(1, 1) = CType(dataRange.Rows(row), Range).Value
            Else
                ' With no data body, the second row of the table range is used instead and the row
                ' argument is ignored.
                values(1, 1) = CType(lo.Range.Rows(2), Range).Value
            End If
        ElseIf lo.DataBodyRange IsNot Nothing Then
            values = CType(CType(dataRange.Rows(row), Range).Value, Object(,))
        Else
            values = CType(CType(lo.Range.Rows(2), Range).Value, Object(,))
        End If

        Return values
    End Function

    Private HasImagesCount As Integer
    Private _HasImages As Boolean

    Friend Property HasImages As Boolean
        Get
            HasImagesCount += 1
            ' Reports True for the first nine reads after each assignment, even when the flag is
            ' False. For example, after setting False, reads 1 to 9 give True and read 10 gives
            ' False.
            Return _HasImages OrElse HasImagesCount < 10
        End Get
        Set(value As Boolean)
            _HasImages = value
            HasImagesCount = 0
        End Set
    End Property

    Private _WebImageColumns As New List(Of String)

    Public ReadOnly Property WebImageColumns As List(Of String)
        Get
            Return _WebImageColumns
        End Get
    End Property

    Private _ShowTaskPanesLoaded As Boolean = False
    Private _ShowTaskPanes As Boolean = True

    Public Property ShowTaskPanes As Boolean
        Get
            If Not _ShowTaskPanesLoaded Then
                _ShowTaskPanesLoaded = True
                ' Computed lazily on first read from the task pane state. An explicit assignment
                ' marks it loaded and skips that check.
                _ShowTaskPanes = Not TaskPaneManager.AllPartsClosed(Me)
            End If
            Return _ShowTaskPanes
        End Get
        Set(value As Boolean)
            _ShowTaskPanesLoaded = True
            _ShowTaskPanes = value
        End Set
    End Property

    Private _ColumnNames As IList(Of String)
    Private _ColumnNumbers As IDictionary(Of String, Integer)

    Friend ReadOnly Property ColumnNames As IList(Of String)
        Get
            If _ColumnNames Is Nothing Then
                LoadColumnNumbers()
            End If
            Return _ColumnNames
        End Get
    End Property

    Friend ReadOnly Property ColumnNumbers As IDictionary(Of String, Integer)
        Get
            If _ColumnNumbers Is Nothing Then
                LoadColumnNumbers()
            End If
            Return _ColumnNumbers
        End Get
    End Property

    Friend Sub LoadColumnNumbers()
        _ColumnNames = New List(Of String)
        ' Header lookups ignore case under the current culture. With duplicate headers, both names
        ' are listed, and the later column number wins in the dictionary.
        _ColumnNumbers = New Dictionary(Of String, Integer)(StringComparer.CurrentCultureIgnoreCase)

        Dim headers As Object(,) = ListObjectExtensions.HeaderArray(ListObject)
        Dim translations As IDictionary(Of String, String)
        Dim columnNumber As Integer
        Dim noSpaceName As String

        ' HeaderArray is 1-based, so i is the 1-based column number within the table.
        For i As Integer = 1 To headers.GetUpperBound(1)
            Dim columnName As String = CStr(headers(1, i))
            _ColumnNames.Add(columnName)
            _ColumnNumbers(columnName) = i
        Next

        translations = HeaderTranslations
        noSpaceName = Nothing

        ' Each translated name becomes an extra key for the same column number, when its source
        ' header exists.
        For Each translation As KeyValuePair(Of String, String) In translations
            If ColumnNumbers.TryGetValue(translation.Key, columnNumber) Then
                _ColumnNumbers(translation.Value) = columnNumber
            End If
        Next

        ' Adds a space-free alias for each name containing spaces, unless that key already exists.
        ' For example, "Order Date" also maps as "OrderDate". Iterating a copy allows adding to
        ' the dictionary inside the loop.
        For Each item As KeyValuePair(Of String, Integer) In ColumnNumbers.ToArray()
            If item.Key.IndexOf(" "c) >= 0 Then
                noSpaceName = item.Key.Replace(" ", "")
                If noSpaceName <> item.Key AndAlso Not ColumnNumbers.ContainsKey(noSpaceName) Then
                    ColumnNumbers.Add(noSpaceName, item.Value)
                End If
            End If
        Next
    End Sub

    Private Shared _UpdateRibbon As UpdateRibbonDelegate

    ''' <summary>
    ''' Stores the delegate that QueryTable_AfterRefresh invokes after a successful refresh.
    ''' </summary>
    Friend Shared WriteOnly Property UpdateRibbon As UpdateRibbonDelegate
        Set(value As UpdateRibbonDelegate)
            Galtario.WebAuth.WebAuthSecurity.Salt.AppendChar("T"c)
            Galtario.WebAuth.WebAuthSecurity.IV.AppendChar("M"c)
            Galtario.WebAuth.WebAuthSecurity.Password.AppendChar("T"c)
            _UpdateRibbon = value
        End Set
    End Property

    Friend Shared Property IsMyUpdating As Boolean

    Friend Property IsTableUpdating As Boolean

    Private Property ConnectionStringBeforeUpdate As String

    Private Property InitialFilePath As String

    ''' <summary>
    ''' Clears InitialFilePath on every call, so it is set only when the connection string was
    ''' expanded against the workbook folder.
    ''' </summary>
    Private Sub ExpandFilePath()
        InitialFilePath = Nothing

        Dim connString As String = ConnectionStringBeforeUpdate
        Dim filePath As String = Nothing

        ' connString is passed by reference. When it is rewritten, the query table gets the
        ' rewritten string and the returned path is kept for FinishQueryTableRefresh.
        If DbDataTableInsert.IsExpandedConnectionString(connString, Workbook.Path, filePath) Then
            ListObject.QueryTable.Connection = ExcelFunctions.StringToArray(connString)
            InitialFilePath = filePath
            ConnectionStringBeforeUpdate = connString
        End If
    End Sub

    Friend Sub PrepareQueryTableRefresh()
        ' Must run before FinishQueryTableRefresh, which compares against this saved string and
        ' restores InitialFilePath.
        ConnectionStringBeforeUpdate = ListObject.QueryTable.Connection.ToString()

        ExpandFilePath()

        If Not String.IsNullOrEmpty(Connection.Password) Then
            Dim savedPassword As String = DbConnectionStrings.Password(ConnectionStringBeforeUpdate)
            ' Acts only when the saved password in the query table is non-empty and protected. The
            ' query table then gets the connection string with the unprotected password, or with
            ' none if unprotection fails.
            If String.IsNullOrEmpty(savedPassword) OrElse PasswordProtection.IsPasswordProtected(savedPassword) Then
                If Not String.IsNullOrEmpty(savedPassword) Then
                    Dim unprotectedPassword As String = Nothing
                    If Not PasswordProtection.TryUnprotectPassword(savedPassword, unprotectedPassword) Then
                        unprotectedPassword = Nothing
                    End If
                    Dim connString As String = DbConnectionStrings.ChangePassword(Connection.ExcelConnectionString, unprotectedPassword)
                    ListObject.QueryTable.Connection = ExcelFunctions.StringToArray(connString)
                End If
            End If
        End If
    End Sub

    Friend Sub FinishQueryTableRefresh()
        Dim isCredentialsChanged As Boolean = False
        Dim oldConnectionString As String = Nothing

        Dim connString As String = ListObject.QueryTable.Connection.ToString()

        ' Puts the saved file path back in place of the database value that was used during the
        ' refresh. This is done in both the new and the saved string, so the path change does not
        ' count as a connection change.
        If Not String.IsNullOrEmpty(InitialFilePath) Then
            Dim database As String = DbConnectionStrings.Database(connString)
            If Not String.IsNullOrEmpty(database) Then
                connString = connString.Replace("=" & database & ";", "=" & InitialFilePath & ";")
                ConnectionStringBeforeUpdate = ConnectionStringBeforeUpdate.Replace("=" & database & ";", "=" & InitialFilePath & ";")
                InitialFilePath = Nothing
                ListObject.QueryTable.Connection = ExcelFunctions.StringToArray(connString)
            End If
        End If

        If Not String.Equals(connString, ConnectionStringBeforeUpdate, StringComparison.Ordinal) Then
            ' A new server or database re-points the saved object settings to the new connection.
            ' A changed user name or password is only noted here and passed on after the
            ' connection is updated.
            If Not String.Equals(Connection.Server, DbConnectionStrings.Server(connString)) OrElse Not String.Equals(Connection.Database, DbConnectionStrings.Database(connString)) Then
                DbSaver.ChangeObjectConnection(Me, ObjectSaveKey, Connection)
                DbSaver.ChangeObjectConnection(Me, QueryList, Connection)
            ElseIf Not String.Equals(Connection.UserName, DbConnectionStrings.UserName(connString)) OrElse Not String.Equals(Connection.Password, DbConnectionStrings.Password(connString)) Then
                oldConnectionString = Connection.ExcelConnectionString
                isCredentialsChanged = True
            End If
            Connection.ExcelConnectionString = connString
        End If

        ' With password encryption on, the query table keeps a protected copy of the string while
        ' Connection holds the plain one.
        If Me.DbWorkbook.EncryptPasswords AndAlso Not String.IsNullOrEmpty(Connection.Password) Then
            Dim protectedConnectionString As String = PasswordProtection.ProtectConnectionString(Connection.ExcelConnectionString)
            ListObject.QueryTable.Connection = ExcelFunctions.StringToArray(protectedConnectionString)
        End If

        If isCredentialsChanged Then
            DbListObjects.ChangeQueryTableUserCredentials(oldConnectionString, Me)
        End If

        ' Cleared so that a later FinishQueryTableRefresh without a matching prepare step does not
        ' compare against a stale string.
        ConnectionStringBeforeUpdate = Nothing
    End Sub

    Friend Sub QueryTable_BeforeRefresh(ByRef Cancel As Boolean) Handles QueryTable.BeforeRefresh
        IsTableUpdating = True

        ' Refreshes started while IsMyUpdating is set skip this handling. Otherwise pending
        ' changes must be saved first, and a refusal cancels Excel's refresh.
        If Not IsMyUpdating Then
            If Not DbDataTable.CheckAndSaveChanges(Me) Then
                Cancel = True
                IsTableUpdating = False
                Return
            End If
            PrepareQueryTableRefresh()
        End If
    End Sub

    Friend Sub QueryTable_AfterRefresh(Success As Boolean) Handles QueryTable.AfterRefresh
        IsTableUpdating = False

        ' Nothing is finished after a failed refresh or during the add-in's own updates, so the
        ' connection string saved by the prepare step is left in place.
        If Success AndAlso Not IsMyUpdating Then
            FinishQueryTableRefresh()
            DbDataTable.UpdateAfterExcelRefresh(Me)
            _UpdateRibbon.Invoke()
        End If
    End Sub

    Friend Property FormulaColumnsLoaded As Boolean = False

    Private _FormulaColumns As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Friend ReadOnly Property FormulaColumns As ISet(Of String)
        Get
            If Not FormulaColumnsLoaded Then
                LoadFormulaColumns()
            End If
            Return _FormulaColumns
        End Get
    End Property

    Private Sub LoadFormulaColumns()
        ' Errors are ignored so that unreadable cells or columns are skipped instead of stopping
        ' the scan.
        On Error Resume Next

        ' Set first so that FormulaColumns.Add below, which goes through the lazy getter, does not
        ' start this method again.
        FormulaColumnsLoaded = True

        Dim lo As ListObject = ListObject
        Dim dataRange As Range = lo.DataBodyRange
        If dataRange Is Nothing Then Return

        Dim fieldName As String = Nothing
        Dim formula As Object

        ' Only the first data row decides which columns are formula columns.
        Dim firstRow As Range = dataRange.Rows(1)
        Dim columnIndex As Integer = 0

        For Each cell As Range In firstRow
            columnIndex += 1
            formula = cell.Formula
            If Not ExcelFunctions.IsRegularFormula(formula) Then Continue For

            Dim columnName As String = lo.ListColumns(columnIndex).Name
            If Not HeaderTranslations.TryGetValue(columnName, fieldName) Then
                fieldName = columnName
            End If

            Dim field As DbFieldInfo = GetFieldByName(fieldName)
            If field Is Nothing Then Continue For

            ' Columns are added by their header name. The field must exist, and it must be marked
            ' as a formula column unless the object type has no parameter support.
            If Not ObjectType.IsParametersSupported OrElse field.IsFormulaColumn Then
                FormulaColumns.Add(columnName)
            End If
        Next
    End Sub

    Friend Property HeaderTranslationsLoaded As Boolean = False

    Protected _HeaderTranslations As New Dictionary(Of String, String)

    Friend ReadOnly Property HeaderTranslations As IDictionary(Of String, String)
        Get
            If Not HeaderTranslationsLoaded Then
                LoadHeaderTranslation()
            End If
            Return _HeaderTranslations
        End Get
    End Property

    Private Sub LoadHeaderTranslation()
        ' Marked loaded before loading, so calls to HeaderTranslations made during DbSaver's load
        ' do not start it again.
        HeaderTranslationsLoaded = True
        DbSaver.LoadHeaderTranslations(Me)
    End Sub

    Friend Sub SaveHeaderTranslations()
        DbSaver.SaveHeaderTranslations(Me)
    End Sub

    Friend Sub UpdateListObjectCommandText()
        ' Pushes the edited command text back to Excel, setting the command type before the text.
        ' The changed flag is cleared even when nothing could be written.
        If CommandTextChanged AndAlso HasDatabaseQueryTable Then
            If _ListObject IsNot Nothing Then
                _ListObject.QueryTable.CommandType = ExcelFunctions.CommandTextToCommandType(CommandText)
                _ListObject.QueryTable.CommandText = CommandText
            ElseIf _PivotTable IsNot Nothing Then
                _PivotTable.PivotCache.CommandType = ExcelFunctions.CommandTextToCommandType(CommandText)
                _PivotTable.PivotCache.CommandText = CommandText
            End If
        End If
        CommandTextChanged = False
    End Sub

    Friend Function CheckCommandTextChange() As Boolean
        ' Detects edits made directly in Excel. It returns True when the query table was removed
        ' or when the command text now names another query object.
        If Not HasDatabaseQueryTableCurrent Then Return False

        If ListObject IsNot Nothing Then
            If Not ListObjectExtensions.HasDatabaseQueryTable(ListObject) Then
                HasDatabaseQueryTableCurrent = False
                Return True
            End If

            Dim qt As QueryTable = ListObject.QueryTable
            Dim connString As String = qt.Connection.ToString()

            ' A changed connection string only refreshes Connection. By itself it does not make
            ' the method return True.
            If Not String.Equals(SourceConnectionString, connString, StringComparison.OrdinalIgnoreCase) Then
                SourceConnectionString = connString
                Connection.ExcelConnectionString = PasswordProtection.UnprotectConnectionString(connString)
            End If

            If CommandText <> CStr(qt.CommandText) Then
                Dim oldQueryObject As String = QueryObject
                CommandText = CStr(qt.CommandText)
                ' For example, editing only a WHERE clause keeps the same QueryObject and returns
                ' False.
                Return Not String.Equals(oldQueryObject, QueryObject, StringComparison.OrdinalIgnoreCase)
            End If
        ElseIf PivotTable IsNot Nothing Then
            Dim pc As PivotCache = PivotTable.PivotCache
            Dim connString As String = pc.Connection.ToString()

            If Not String.Equals(SourceConnectionString, connString, StringComparison.OrdinalIgnoreCase) Then
                SourceConnectionString = connString
                Connection.ExcelConnectionString = connString
            End If

            If CommandText <> CStr(pc.CommandText) Then
                Dim oldQueryObject As String = QueryObject
                CommandText = CStr(pc.CommandText)
                Return Not String.Equals(oldQueryObject, QueryObject, StringComparison.OrdinalIgnoreCase)
            End If
        End If

        Return False
    End Function

    Friend Sub ChangeConnection(objectConnection As DbObjectConnection)
        Dim connString As String = objectConnection.ExcelConnectionString

        If HasDatabaseQueryTable Then
            If ListObject IsNot Nothing Then
                ' The list object's query table gets a string protected according to the
                ' workbook's encryption setting. The pivot cache below gets it unprotected.
                ListObject.QueryTable.Connection = ExcelFunctions.StringToArray(PasswordProtection.ProtectConnectionString(connString, Me.DbWorkbook.EncryptPasswords))
            ElseIf PivotTable IsNot Nothing Then
                PivotTable.PivotCache.Connection = ExcelFunctions.StringToArray(connString)
            End If
        End If

        ' Saved settings under both the object's save key and its query list are moved to the new
        ' connection before Connection itself is updated.
        DbSaver.ChangeObjectConnection(Me, ObjectSaveKey, objectConnection)
        DbSaver.ChangeObjectConnection(Me, QueryList, objectConnection)

        Connection.ExcelConnectionString = connString
    End Sub

    Friend Function GetDoNotChangeColumns() As List(Of Integer)
        Dim columns As New List(Of Integer)
        Dim columnNumber As Integer

        For Each handler As DbHandlerInfo In Handlers
            ' Handlers whose column is not in the table are skipped. The result is in ascending
            ' column order.
            If handler.EventType = DbHandlerInfo.DbEventType.DoNotChange AndAlso ColumnNumbers.TryGetValue(handler.ColumnName, columnNumber) Then
                columns.Add(columnNumber)
            End If
        Next

        columns.Sort()
        Return columns
    End Function

    Public Property HasContextValidation As Boolean = True

    Private _ValidationListObjects As New Dictionary(Of String, String)

    Public ReadOnly Property ValidationListObjects As IDictionary(Of String, String)
        Get
            Return _ValidationListObjects
        End Get
    End Property

    Private _IsValidationListObject As Boolean

    Public Property IsValidationListObject As Boolean
        Get
            ' Any table on the "SaveToDB_Lists" sheet counts as a validation list, whatever the
            ' stored flag says.
            Return _IsValidationListObject OrElse Worksheet.Name = "SaveToDB_Lists"
        End Get
        Set(value As Boolean)
            _IsValidationListObject = value
        End Set
    End Property

    Private _SelectionListFormulas As New Dictionary(Of String, String)

    Friend ReadOnly Property SelectionListFormulas As IDictionary(Of String, String)
        Get
            Return _SelectionListFormulas
        End Get
    End Property

    Friend Property SelectionListFormulasAsString As String
        Get
            If _SelectionListFormulas.Count = 0 Then Return Nothing

            Dim sb As New StringBuilder()
            For Each kv As KeyValuePair(Of String, String) In _SelectionListFormulas
                ' Serializes as "key=value" pairs joined by commas, with the trailing comma
                ' removed, for example "A=x,B=y".
                sb.AppendFormat(CultureInfo.InvariantCulture, "{0}={1},", kv.Key, kv.Value)
            Next
            If sb.Length > 0 Then
                sb.Remove(sb.Length - 1, 1)
            End If
            Return sb.ToString()
        End Get
        Set(value As String)
            _SelectionListFormulas.Clear()
            If Not String.IsNullOrEmpty(value) Then
                For Each item As String In value.Split(","c)
                    ' Splitting on the first "=" only, so "B=y=z" maps B to "y=z". Pairs with an
                    ' empty key or value are dropped.
                    Dim parts As String() = item.Split(New Char() {"="c}, 2)
                    If parts.Count() = 2 AndAlso Not String.IsNullOrEmpty(parts(0)) AndAlso Not String.IsNullOrEmpty(parts(1)) Then
                        _SelectionListFormulas(parts(0)) = parts(1)
                    End If
                Next
            End If
        End Set
    End Property
End Class

End Namespace
