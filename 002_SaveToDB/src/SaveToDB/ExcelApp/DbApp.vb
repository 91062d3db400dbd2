' Serves as the static bridge between Excel events and ribbon commands and the add-in's database
' table layer (DbListObjects, DbDataTable, DbHandlers, DbNamedCells, TaskPaneManager and the cell
' and list editors). Startup must run first: it stores the Excel Application that nearly every
' method reads for the active sheet or cell, and it wires library callbacks back into this class
' and DbSaver. Sheet-change and selection events are checked here and then passed to table
' handlers, change tracking and task panes. The shared ConnectionOpened flag ties
' OpenOpenedConnection and CloseOpenedConnection to DbSqlConnect.KeepConnectionOpened and
' DbListObjects.IsDelayedSave: the connection opens while a single data cell is selected and
' closes when the selection leaves the table, on deactivation, on save and on close. Ribbon
' commands usually act on the active sheet's active DbListObject, calling
' DbDataTable.CheckAndSaveChanges before any reload.
Imports System.Runtime.InteropServices
Imports Galtario.Core
Imports Galtario.ExcelCore
Imports Galtario.Data

Namespace SaveToDB.ExcelApp
    ''' <summary>
    ''' Has only shared members; the private constructor below means it is never instantiated, so
    ''' all state lives in the shared fields.
    ''' </summary>
    Friend NotInheritable Class DbApp

        ''' <summary>
        ''' Assigned by Startup and read by most methods for ActiveCell, ActiveSheet and
        ''' ActiveWorkbook, so any of them called before Startup fails with a null reference.
        ''' </summary>
        Friend Shared Application As Microsoft.Office.Interop.Excel.Application
        ''' <summary>
        ''' True after OpenOpenedConnection has turned on the kept-open connection and delayed save,
        ''' so repeated open or close calls do nothing until the state actually changes.
        ''' </summary>
        Private Shared ConnectionOpened As Boolean

        ''' <summary>
        ''' Read only by ShowPictures in TRACE builds: the table name and row of the last task-pane
        ''' refresh, so selecting the same row again skips the picture scan.
        ''' </summary>
        Private Shared LastTaskPaneLoName As String
        Private Shared LastTaskPaneRow As Integer

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Order matters: Application is set first because DbSqlConnect.ExecutablePath reads
        ''' Application.Path, and LoadOptions runs last once the delegates and paths are in place.
        ''' </summary>
        Friend Shared Sub Startup(app As Microsoft.Office.Interop.Excel.Application)
            Application = app

            ' Library objects load stored fields and parameters through these DbSaver delegates
            ' rather than reading storage themselves.
            DbConnectedObjectInfo.StorageLoadFields = AddressOf DbSaver.LoadFields
            DbConnectedObjectInfo.StorageLoadParameters = AddressOf DbSaver.LoadParameters

            ' Table formatting asks GetHeaderTranslations for captions, and the options form calls
            ' back into CleanDataSheets; both callbacks live in this class.
            Galtario.ExcelFormats.ExcelTableFormat.ColumnTranslationFunction = AddressOf GetHeaderTranslations
            Forms.FormOptions.CleanDataSheets = AddressOf CleanDataSheets

            DbSqlConnect.ExecutablePath = Application.Path
            DbSqlHelper.AppCultureInfo = AddInGlobal.ExcelCultureInfo
            ' The current caption is the lookup key for its localized text, so the stored value is
            ' replaced by its translation.
            DbLoader.ErrorDialogCaption = LocalizationManager.GetString(DbLoader.ErrorDialogCaption)

            LoadOptions()
        End Sub

        ''' <summary>
        ''' Copies connection and command timeouts and the parameter history limit from the registry
        ''' settings into the data library; RunFormOptions calls it again after OK so changed
        ''' options apply without a restart.
        ''' </summary>
        Friend Shared Sub LoadOptions()
            If Not AddInGlobal.DataComplete Then
                'This code START should run dynamically by Reactor technology
                Galtario.WebAuth.WebAuthSecurity.Salt.AppendChar("f"c)
                Galtario.WebAuth.WebAuthSecurity.IV.AppendChar("3"c)
                'This code FINISH should run dynamically by Reactor technology
            End If

            DbSqlConnect.ConnectionTimeout = AppReg.DbRegistry.ConnectionTimeout
            DbSqlConnect.CommandTimeout = AppReg.DbRegistry.CommandTimeout
            DbFieldBaseInfo.ParameterHistoryLimit = AppReg.DbRegistry.ParameterHistoryLimit
        End Sub

        Friend Shared Sub LoadLanguage()
            'This code START should run dynamically by Reactor technology
            Galtario.WebAuth.WebAuthSecurity.Salt.AppendChar("Y"c)
            Galtario.WebAuth.WebAuthSecurity.IV.AppendChar("A"c)
            'This code FINISH should run dynamically by Reactor technology
        End Sub

        ''' <summary>
        ''' Stores the ribbon-refresh delegate on DbListObject so table code can ask the host to
        ''' redraw the ribbon.
        ''' </summary>
        Friend Shared Sub SetUpdateRibbonProcedure(value As UpdateRibbonDelegate)
            'This code START should run dynamically by Reactor technology
            Galtario.WebAuth.WebAuthSecurity.Salt.AppendChar("C"c)
            Galtario.WebAuth.WebAuthSecurity.IV.AppendChar("7"c)
            Galtario.WebAuth.WebAuthSecurity.Password.AppendChar("C"c)
            'This code finish should run dynamically by Reactor technology

            DbListObject.UpdateRibbon = value
        End Sub

        ''' <summary>
        ''' Returns Nothing when GetDbListObject finds no managed object for the Excel table;
        ''' otherwise the managed table's header translation map.
        ''' </summary>
        Friend Shared Function GetHeaderTranslations(lo As Microsoft.Office.Interop.Excel.ListObject) As IDictionary(Of String, String)
            Dim dlo As DbListObject = DbListObjects.GetDbListObject(lo)
            Return If(dlo Is Nothing, Nothing, dlo.HeaderTranslations)
        End Function


        ''' <summary>
        ''' True when DbListObjects reports a non-empty default table name for the worksheet
        ''' context.
        ''' </summary>
        Friend Shared Function HasDefaultDbListObject(wc As WorksheetContext) As Boolean
            Return Not String.IsNullOrEmpty(DbListObjects.GetDefaultListObjectName(wc))
        End Function

        ''' <summary>
        ''' Fills the ribbon state for the active sheet through ByRef flags and by appending to the
        ''' caller's queryList, parameters and actions lists. Several flags (isSheetSaveable,
        ''' isMergeable and the filter flags on early exits) are only ever set here, never cleared,
        ''' so the caller must pass them initialized. queryListKey is compared with a configuration
        ''' id, which lets the caller keep the previous key and skip rebuilding an unchanged query
        ''' list.
        ''' </summary>
        Friend Shared Sub GetRibbonData(wc As WorksheetContext, _
                                        ByRef name As String, _
                                        ByRef isActive As Boolean, _
                                        ByRef isPivotTable As Boolean, _
                                        ByRef isRoutine As Boolean, _
                                        ByRef isEditable As Boolean, _
                                        ByRef isMergeable As Boolean, _
                                        ByRef isSheetReloadable As Boolean, _
                                        ByRef isSheetSaveable As Boolean, _
                                        ByRef isShowTaskPanes As Boolean, _
                                        ByRef isShowFilterNew As Boolean, _
                                        ByRef isShowFilterChanged As Boolean, _
                                        ByRef queryLocked As Boolean, _
                                        ByRef queryListKey As String, _
                                        queryList As IList(Of KeyValuePair(Of String, String)), _
                                        ByRef queryListItemIndex As Integer, _
                                        parameters As IList(Of DbRibbonParameterInfo), _
                                        actions As IList(Of DbRibbonActionInfo))
            ' Cleared first so every early exit below reports that no managed table is active.
            isActive = False

            Dim l As IList(Of DbListObject) = DbListObjects.GetListObjects(wc.Worksheet)
            ' The sheet can be reloaded when it has any managed table and saved when at least one
            ' of them is editable; the loop stops at the first editable one.
            isSheetReloadable = l.Count > 0
            For Each dlo As DbListObject In l
                If dlo.IsEditable Then isSheetSaveable = True : Exit For
            Next

            ' The active cell drives both the fallback table lookup and the action handlers
            ' offered for the cell.
            Dim cell As Microsoft.Office.Interop.Excel.Range = Application.ActiveCell

            Dim dlo0 As DbListObject = Nothing
            ' The active DbListObject is only looked up when the sheet has managed tables;
            ' otherwise dlo0 stays Nothing.
            If l.Count > 0 Then dlo0 = DbListObjects.GetActiveDbListObject(wc)

            ' Fallback when there is no active managed table: use the table under the cell or, if
            ' none, the sheet's only table. Only the merge and task-pane flags are reported, and
            ' isActive stays False.
            If dlo0 Is Nothing Then
                Dim lo As Microsoft.Office.Interop.Excel.ListObject = cell.ListObject
                If lo Is Nothing AndAlso wc.ListObjectsCount = 1 Then lo = wc.ListObjects(1)

                If Not lo Is Nothing Then
                    dlo0 = DbListObjects.GetDbListObject(lo)

                    isMergeable = dlo0.IsMergeable
                    isShowTaskPanes = dlo0.ShowTaskPanes

                    Exit Sub
                End If
            End If

            If dlo0 Is Nothing Then Exit Sub

            ' From here a managed table is active and all of its ribbon state is reported.
            name = dlo0.Name
            isActive = True
            isPivotTable = dlo0.IsPivotTable
            isRoutine = dlo0.ObjectType.IsParametersSupported
            isEditable = dlo0.IsEditable
            isShowTaskPanes = dlo0.ShowTaskPanes

            ' Pivot tables never offer the new/changed filters. Otherwise the changed-rows filter
            ' needs an editable table that is not saved by merge, and the new-rows filter needs
            ' the row-number column that DbFilterChanges filters on.
            If isPivotTable Then
                isShowFilterNew = False
                isShowFilterChanged = False
            Else
                isShowFilterChanged = isEditable AndAlso Not dlo0.IsSavedByMerge
                isShowFilterNew = dlo0.ListObject.HasRowNumbers
            End If

            isMergeable = dlo0.IsMergeable

            ' The query selector is locked for pivot tables as well as for tables whose query is
            ' locked.
            queryLocked = dlo0.QueryLocked OrElse dlo0.IsPivotTable

            ' Parameters, action handlers and the query name below are read from the connected
            ' object, not from dlo0 itself.
            Dim obj As DbListObject = dlo0.ConnectedObject
            ' Complex selects get no ribbon parameters, actions or query list.
            If obj.ObjectType.IsDbComplexSelect Then Exit Sub

            ' Routines offer only input parameters that are not context parameters and whose data
            ' type can be used in a WHERE clause; tables and views offer each named field that
            ' already has a command value.
            If obj.ObjectType.IsParametersSupported Then
                For Each pr As DbParameterInfo In obj.Parameters
                    If Not pr.IsContextParameter AndAlso pr.IsInputParameter AndAlso pr.DataTypeProperties.IsWhereSuitable Then
                        Dim rPr As New DbRibbonParameterInfo(pr, obj.CommandRibbonValue(pr.Name))
                        parameters.Add(rPr)
                    End If
                Next
            Else
                For Each f As DbFieldInfo In obj.Fields
                    If Not String.IsNullOrEmpty(f.Name) AndAlso obj.CommandValues.ContainsKey(f.Name) Then
                        Dim rPr As New DbRibbonParameterInfo(f, obj.CommandRibbonValue(f.Name))
                        parameters.Add(rPr)
                    End If
                Next
            End If

            ' Handlers come from the connected object and the active cell. Separators become
            ' separator entries; other entries carry the handler in MyTag, which ActionsMenuClick
            ' later casts back to DbHandlerInfo.
            Dim hl As IList(Of DbHandlerInfo) = DbHandlers.GetActionHandlers(obj, cell)
            If Not hl Is Nothing AndAlso hl.Count > 0 Then
                For Each h As DbHandlerInfo In hl
                    Dim action As New DbRibbonActionInfo
                    With action
                        If h.HandlerType.IsMenuSeparator Then
                            action.IsSeparator = True
                        Else
                            .Label = h.TranslatedHandlerName
                            .ScreenTip = h.TranslatedHandlerDescription
                            .SuperTip = h.TranslatedHandlerComment
                            .MyTag = h
                            .ImageMso = h.ImageMso
                        End If
                    End With
                    actions.Add(action)
                Next
            End If

            ' Without a query object the query list stays empty and the key is cleared, so the
            ' next call with a query rebuilds the list.
            Dim qt As String = obj.QueryObject
            If String.IsNullOrEmpty(qt) Then
                queryListKey = Nothing
                Exit Sub
            End If

            ' A pivot table lists only its own query, selected at the last index of the caller's
            ' list (index 0 when the list starts empty).
            If dlo0.IsPivotTable Then
                queryList.Add(New KeyValuePair(Of String, String)(qt, obj.TranslatedName))
                queryListItemIndex = queryList.Count - 1
                queryListKey = qt
                Exit Sub
            End If

            ' IndexOfKey gives the position of the current query in the sorted object list, or -1
            ' when the configured list does not contain it.
            Dim ooll As SortedList(Of String, DbObjectInfo) = DbQueryList.GetObjectList(dlo0.Workbook, dlo0.Connection, dlo0.QueryList)
            queryListItemIndex = ooll.IndexOfKey(qt)
            ' When the current query is not in the configured list, only that query is shown, with
            ' the table's own translated name.
            If queryListItemIndex < 0 Then
                queryList.Add(New KeyValuePair(Of String, String)(qt, dlo0.TranslatedName))
                queryListItemIndex = queryList.Count - 1
                queryListKey = qt
                Exit Sub
            End If

            ' The id joins workbook name, server key, database key and query list name, e.g.
            ' "Book1 srv db lst"; the list is only refilled when this differs, ignoring case, from
            ' the key the caller passed in.
            With dlo0.Workbook
                Dim configId As String = String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0} {1} {2} {3}", _
                                                        .Name, dlo0.Connection.ServerKey, dlo0.Connection.DatabaseKey, dlo0.QueryList)
                If Not String.Equals(queryListKey, configId, StringComparison.OrdinalIgnoreCase) Then
                    queryListKey = configId
                    Dim key As String
                    Dim ids As New HashSet(Of String)
                    For Each ooi As KeyValuePair(Of String, DbObjectInfo) In ooll
                        key = ooi.Key
                        With ooi.Value
                            ' Display names are kept unique: the first object with a translated
                            ' name shows that name, a later object with the same name shows its
                            ' key instead, and it is skipped if that key is also taken. Keys
                            ' "dbo.A" and "s.A" both named "A" give ("dbo.A","A") and
                            ' ("s.A","s.A").
                            If Not ids.Contains(.TranslatedName) Then
                                ids.Add(.TranslatedName)
                                queryList.Add(New KeyValuePair(Of String, String)(key, .TranslatedName))
                            ElseIf Not ids.Contains(key) Then
                                ids.Add(key)
                                queryList.Add(New KeyValuePair(Of String, String)(key, key))
                            End If
                        End With
                    Next
                End If
            End With
        End Sub

        ''' <summary>
        ''' Handles row inserts and deletes. Inside a managed table it refreshes row numbers and row
        ''' tracking and runs sheet-change handlers; outside any table it rechecks the sheet's table
        ''' list and each table's rows. Only the outside path can return True, when the table list
        ''' changed.
        ''' </summary>
        Friend Shared Function SheetChangeRowAddDelete(target As Microsoft.Office.Interop.Excel.Range, entireRows As Boolean) As Boolean
            Dim result As Boolean = False

            Dim lo As Microsoft.Office.Interop.Excel.ListObject = target.ListObject
            If Not lo Is Nothing Then
                Dim dlo As DbListObject = DbListObjects.GetDbListObject(lo)
                ' Changes made while the table itself is being rewritten are ignored, so the
                ' add-in's own reloads do not trigger handlers.
                If dlo.IsTableUpdating Then Return False

                DbClearRowNumber.ClearRowNumber(lo, target)

                dlo.CheckRowAddDelete(target)

                ' Handlers are skipped when the change spans the whole table: a header plus ten
                ' rows gives eleven range rows, so deleting eleven or more rows exits here.
                ' Changes to the totals row are skipped too.
                If target.Rows.Count >= dlo.ListObject.Range.Rows.Count Then Return False
                If dlo.ListObject.ShowTotals AndAlso dlo.ListObject.TotalsRowRange.Address = target.Address Then Return False

                Dim nonListObjectCellsIsChanged As Boolean = False
                DbHandlers.CellChanged(dlo, target, True, nonListObjectCellsIsChanged)
            Else
                Dim ws As Microsoft.Office.Interop.Excel.Worksheet = target.Worksheet
                result = DbListObjects.CheckListObjectListChanges(ws)

                For Each dlo As DbListObject In DbListObjects.GetAllListObjects(ws)
                    dlo.CheckTableRows()
                Next dlo
            End If

            SheetChangeRowAddDelete = result
        End Function

        ''' <summary>
        ''' Handles edits outside table bodies: rechecks tables, refreshes the editors, lets pivot
        ''' logic claim the change, then copies named field cells into their tables and reloads
        ''' queries that depend on the changed values.
        ''' </summary>
        Friend Shared Function SheetChangeNonListObjectCell(target As Microsoft.Office.Interop.Excel.Range) As Boolean
            Dim ctx As New WorksheetContext(target)

            Dim variablesChanged As Boolean = False

            'Multiple cells selected
            Dim checkTables As Boolean = target.Rows.Count > 1
            ' A change spanning several rows may have added or removed tables, so the table list
            ' is rechecked before the per-table row checks.
            If checkTables Then
                variablesChanged = DbListObjects.CheckListObjectListChanges(ctx)
                ' Reset so that after the loop it is True only when a CheckTableRows call raised a
                ' COM error.
                checkTables = False
            End If

            For Each dlo As DbListObject In DbListObjects.GetAllListObjects(ctx.Worksheet)
                Try
                    dlo.CheckTableRows()
                Catch ex As COMException
                    ' A COM error usually means the table was removed or changed shape, so the
                    ' table list is rechecked after the loop instead of stopping.
                    checkTables = True
                End Try
            Next dlo

            If checkTables Then variablesChanged = DbListObjects.CheckListObjectListChanges(ctx)

            dbCellEditor.ShowCellEditor(target, ctx.DbWorkbook)
            dbListEditor.ShowListEditor(target, ctx.DbWorkbook, Nothing)

            ' When the table list did not change and pivot handling takes the change, the method
            ' returns at once and named-cell processing is skipped.
            If Not variablesChanged AndAlso dbPivotTable.SheetChangePivotTable(ctx, target) Then Return True

            Dim values As IDictionary(Of String, Object) = DbNamedCells.GetRangeContextValues(target)

            ChangeFields(ctx, values)

            ' Or, not OrElse, is used, so ReloadParameterQueries runs even when the table list
            ' already changed.
            Return (variablesChanged Or DbDataTable.ReloadParameterQueries(target, values))
        End Function

        ''' <summary>
        ''' Writes named-cell values called field_&lt;table&gt;_&lt;column&gt; back into the cursor
        ''' row of the named table. Table names may themselves contain one underscore, so two splits
        ''' are tried.
        ''' </summary>
        Private Shared Sub ChangeFields(wc As WorksheetContext, values As IDictionary(Of String, Object))
            For Each kvp As KeyValuePair(Of String, Object) In values
                If kvp.Key.StartsWith("field_", StringComparison.OrdinalIgnoreCase) Then
                    ' "field_" takes indexes 0 to 5, so searching from 7 leaves a table name of at
                    ' least one character. For "field_Sales_Amount", i0 is 11, the table is
                    ' "Sales" and the column is "Amount".
                    Dim i0 As Integer = kvp.Key.IndexOf("_"c, 7)
                    If i0 >= 0 Then
                        Dim name As String = kvp.Key.Substring(6, i0 - 6)
                        Dim columnName As String = kvp.Key.Substring(i0 + 1)
                        Dim dlo As DbListObject = DbListObjects.GetDbListObjectByName(wc.Workbook, name)
                        If dlo Is Nothing Then
                            ' If no table has the first name, the split moves to the next
                            ' underscore: "field_Sales_EU_Amount" first tries "Sales", then
                            ' "Sales_EU" with column "Amount". Keys with no further underscore are
                            ' skipped.
                            i0 = kvp.Key.IndexOf("_"c, i0 + 1)
                            If i0 < 0 Then Continue For

                            name = kvp.Key.Substring(6, i0 - 6)
                            columnName = kvp.Key.Substring(i0 + 1)
                            dlo = DbListObjects.GetDbListObjectByName(wc.Workbook, name)
                        End If

                        ' A value is written only when the table exists, it has the column, and
                        ' its cursor row lies between 1 and the number of list rows.
                        Dim index As Integer
                        If Not dlo Is Nothing AndAlso dlo.ColumnNumbers.TryGetValue(columnName, index) AndAlso _
                                dlo.CursorRow >= 1 AndAlso dlo.CursorRow <= dlo.ListObject.ListRows.Count Then
                            CType(dlo.ListObject.DataBodyRange.Cells(dlo.CursorRow, index), Microsoft.Office.Interop.Excel.Range).Value = kvp.Value
                        End If
                    End If
                End If
            Next kvp
        End Sub

        ''' <summary>
        ''' Narrows a multi-row change to its visible cells when an AutoFilter is active, so hidden
        ''' filtered rows are not treated as edited. Pasting over ten rows with four of them
        ''' filtered out returns the six visible rows; rows hidden without any filter keep the full
        ''' target.
        ''' </summary>
        Private Shared Function GetChangedRange(lo As Microsoft.Office.Interop.Excel.ListObject, target As Microsoft.Office.Interop.Excel.Range) As Microsoft.Office.Interop.Excel.Range
            ' With screen updating off (macros, bulk updates) the target is used unchanged and the
            ' visible-cell lookup is avoided.
            If Not lo.Application.ScreenUpdating Then Return target

            Try
                Dim rowCount As Integer = target.Rows.Count
                ' Ranges of one or two rows are always used whole.
                If rowCount < 3 Then Return target

                Dim visibleRange As Microsoft.Office.Interop.Excel.Range = target.SpecialCells(Microsoft.Office.Interop.Excel.XlCellType.xlCellTypeVisible)
                ' When every row is visible there is nothing to narrow.
                If visibleRange.Rows.Count = rowCount Then Return target

                Dim hasCheckedFilter As Boolean = False

                Dim filters As Microsoft.Office.Interop.Excel.AutoFilter = lo.AutoFilter
                If Not filters Is Nothing Then
                    For Each f As Microsoft.Office.Interop.Excel.Filter In filters.Filters
                        If f.On Then hasCheckedFilter = True : Exit For
                    Next
                End If

                If Not hasCheckedFilter Then Return target

                Return visibleRange
            Catch comEx As COMException
                Return target
            End Try
        End Function

        ''' <summary>
        ''' Handles edits inside a table body. Editors are refreshed first for any table; the rest
        ''' only runs for editable tables or tables with sheet-change handlers. Order: narrow to
        ''' visible cells, refresh row numbers, record the change (editable tables only), then run
        ''' handlers.
        ''' </summary>
        Friend Shared Sub SheetChangeListObjectCells(lo As Microsoft.Office.Interop.Excel.ListObject, target As Microsoft.Office.Interop.Excel.Range)
            Dim dlo As DbListObject = DbListObjects.GetDbListObject(lo)

            dbCellEditor.ShowCellEditor(target, dlo.DbWorkbook)

            dbListEditor.ShowListEditor(target, dlo.DbWorkbook, dlo)
            If Not dlo.IsEditable AndAlso Not dlo.HasHandlersOfSheetChange Then Exit Sub

            target = GetChangedRange(lo, target)

            DbClearRowNumber.ClearRowNumber(lo, target)

            If dlo.IsEditable Then DbChangeCache.Update(lo, target)

            Dim nonListObjectCellsIsChanged As Boolean = False
            DbHandlers.CellChanged(dlo, target, False, nonListObjectCellsIsChanged)

            ' When a handler wrote cells outside the table, pending changes are saved first and
            ' the table is reloaded only if that save went ahead.
            If nonListObjectCellsIsChanged Then
                If DbDataTable.CheckAndSaveChanges(dlo) Then DbDataTable.ReloadQuery(dlo, False, False)
            End If
        End Sub

        Friend Shared Function CheckListObjectListChanges(ws As Microsoft.Office.Interop.Excel.Worksheet) As Boolean
            Return DbListObjects.CheckListObjectListChanges(ws)
        End Function

        Friend Shared Function SheetPivotTableUpdate(sh As Object, pt As Microsoft.Office.Interop.Excel.PivotTable) As Boolean
            Return dbPivotTable.SheetPivotTableUpdate(sh, pt)
        End Function

        ''' <summary>
        ''' The worksheet argument is not used; the context is built from the target range.
        ''' </summary>
        Friend Shared Function SheetChangePivotTable(ws As Microsoft.Office.Interop.Excel.Worksheet, target As Microsoft.Office.Interop.Excel.Range) As Boolean
            Return dbPivotTable.SheetChangePivotTable(New WorksheetContext(target), target)
        End Function

        ''' <summary>
        ''' Reacts to selection changes and returns whether the table's navigation state changed.
        ''' The kept-open connection lives only while a single data cell of a table is selected;
        ''' every other branch closes it.
        ''' </summary>
        Friend Shared Function SheetSelectionChange(r As Microsoft.Office.Interop.Excel.Range) As Boolean
            Dim ctx As New ListObjectContext(r)

            ' With screen updating off, selection changes come from code, not the user, and are
            ' ignored.
            If Not ctx.ScreenUpdating Then Return False

            If Not ctx.IsOneCell Then
                CloseOpenedConnection()

                ' A merged cell counts as a single cell: the editors show its top-left cell. Any
                ' other multi-cell selection hides both editors.
                If ctx.IsOneMergedCell Then
                    Dim cell = CType(r.Cells(1, 1), Microsoft.Office.Interop.Excel.Range)
                    dbCellEditor.ShowCellEditor(cell, ctx.DbWorkbook)
                    dbListEditor.ShowListEditor(cell, ctx.DbWorkbook, ctx.DbListObject)
                Else
                    TaskPaneManager.HideCellEditor(ctx.DbWorkbook)
                    TaskPaneManager.HideListEditor(ctx.DbWorkbook)
                End If

                Return False
            End If

            dbCellEditor.ShowCellEditor(r, ctx.DbWorkbook)
            dbListEditor.ShowListEditor(r, ctx.DbWorkbook, ctx.DbListObject)

            If ctx.ListObject Is Nothing Then
                CloseOpenedConnection()
                HidePictures(ctx)
                Return False
            End If

            ' Row numbers below 1 mean the header row; the connection closes but task panes are
            ' left as they are.
            If ctx.ListObjectCellRow < 1 Then
                CloseOpenedConnection()
                Return False
            End If

            ShowPictures(ctx)

            ' Opened before handlers run so that selection-change handlers and the cursor update
            ' can reuse one connection and delay saves.
            OpenOpenedConnection()

            Dim navigationChanges As Boolean = DbHandlers.SelectionChange(ctx, False)
            Try
                ' The cursor row is updated even if a handler reported no change; the Or keeps
                ' either result.
                navigationChanges = navigationChanges Or ctx.DbListObject.UpdateCursorRow(ctx.ListObjectCellRow)
            Finally
                ' The library flags and screen updating are restored even when a handler throws; a
                ' handler that turned screen updating off does not leave Excel frozen.
                DbSqlConnect.KeepConnectionOpened = False
                DbListObjects.IsDelayedSave = False
                If Not Application.ScreenUpdating Then Application.ScreenUpdating = True
            End Try

            ' The high bit 32768 of GetKeyState means a key is held down; the connection closes
            ' unless one of the two tested keys is held, which keeps it open during a held key
            ' press.
            If (Galtario.WinAPI.NativeMethods.GetKeyState(40) And 32768) = 0 AndAlso (Galtario.WinAPI.NativeMethods.GetKeyState(38) And 32768) = 0 Then CloseOpenedConnection()

            Return navigationChanges
        End Function

        ''' <summary>
        ''' Does nothing when already open; otherwise sets the shared flag together with the two
        ''' library flags.
        ''' </summary>
        Private Shared Sub OpenOpenedConnection()
            If ConnectionOpened Then Exit Sub

            ConnectionOpened = True
            DbSqlConnect.KeepConnectionOpened = True
            DbListObjects.IsDelayedSave = True
        End Sub

        ''' <summary>
        ''' Does nothing when already closed, so it can be called from every exit path and event
        ''' without extra checks.
        ''' </summary>
        Private Shared Sub CloseOpenedConnection()
            If Not ConnectionOpened Then Exit Sub

            ConnectionOpened = False
            DbSqlConnect.KeepConnectionOpened = False
            DbListObjects.IsDelayedSave = False
        End Sub

        ''' <summary>
        ''' Reruns selection-change handlers after a resize, only for a workbook with one window in
        ''' the normal state and only when the active cell is in a table.
        ''' </summary>
        Friend Shared Sub WindowResize(wb As Microsoft.Office.Interop.Excel.Workbook, wn As Microsoft.Office.Interop.Excel.Window)
            If wn.WindowState <> Microsoft.Office.Interop.Excel.XlWindowState.xlNormal OrElse wb.Windows.Count > 1 Then Exit Sub

            Dim lc As New ListObjectContext(wn.ActiveCell)
            If lc.ListObject Is Nothing Then Exit Sub

            DbHandlers.SelectionChange(lc, True)
        End Sub

        ''' <summary>
        ''' Cells inside a table go to table double-click handlers; all others get a chance at
        ''' pivot-table double-click handling.
        ''' </summary>
        Friend Shared Function DoubleClick(cell As Microsoft.Office.Interop.Excel.Range, ByRef cancel As Boolean) As Boolean
            If Not cell.ListObject Is Nothing _
                Then Return DbHandlers.DoubleClick(cell, cancel)

            Return dbPivotTable.TryPivotTableDoubleClick(cell, cancel)
        End Function

        Friend Shared Sub RightClick(sh As Object, target As Microsoft.Office.Interop.Excel.Range, ByRef cancel As Boolean, handler As Microsoft.Office.Core._CommandBarButtonEvents_ClickEventHandler)
            DbHandlers.RightClick(sh, target, cancel, handler)
        End Sub

        Friend Shared Sub ClearContextMenu(sh As Object)
            DbHandlers.ClearContextMenu(sh)
        End Sub

        ''' <summary>
        ''' If another handler has already cancelled the default action, this click is ignored and
        ''' returns False; otherwise it claims the click by setting cancelDefault.
        ''' </summary>
        Friend Shared Function ContextMenuClick(ctrl As Microsoft.Office.Core.CommandBarButton, ByRef cancelDefault As Boolean) As Boolean
            If cancelDefault Then Return False

            cancelDefault = True

            Dim dlo As DbListObject

            ' The refresh item saves or discards pending changes first; declining returns False
            ' without reloading.
            If ctrl.Tag = "SaveToDB_Refresh" Then
                dlo = DbListObjects.GetActiveDbListObject(CType(Application.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet))

                If Not DbDataTable.CheckAndSaveChanges(dlo) Then Return False

                Return DbDataTable.ReloadQuery(dlo, False, False)
            End If

            Dim [goSub] As Boolean = False
            Dim callback As Boolean = DbHandlers.ContextMenuButton_Click(ctrl, [goSub])
            ' goSub tells whether the handler wants the active table reloaded; without it the
            ' handler's own result is returned.
            If Not [goSub] Then Return callback

            dlo = DbListObjects.GetActiveDbListObject(CType(Application.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet))

            Return DbDataTable.ReloadQuery(dlo, False, True)
        End Function

        ''' <summary>
        ''' MyTag is the DbHandlerInfo stored by GetRibbonData; DirectCast throws if another type is
        ''' passed. The table is reloaded only when the handler sets goSub.
        ''' </summary>
        Friend Shared Function ActionsMenuClick(MyTag As Object) As Boolean
            Dim dlo As DbListObject = DbListObjects.GetActiveDbListObject(CType(Application.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet))

            Dim cell As Microsoft.Office.Interop.Excel.Range = Application.ActiveCell

            Dim [goSub] As Boolean = False
            Dim callback As Boolean = DbHandlers.ActionsButton_Click(dlo, DirectCast(MyTag, DbHandlerInfo), cell, [goSub])
            If Not [goSub] Then Return callback

            Return DbDataTable.ReloadQuery(dlo, False, True)
        End Function

        Friend Shared Sub HidePictures(context As ListObjectContext)
        End Sub

        ''' <summary>
        ''' Shows web images of the selected row in task panes. A table is scanned only after a
        ''' picture URL has been seen: HasImages starts false until the active cell holds one.
        ''' Columns whose panes were shown before but hold no picture in this row have their task
        ''' parts cleared.
        ''' </summary>
        Friend Shared Sub ShowPictures(context As ListObjectContext)
#If TRACE Then
            ' In TRACE builds the scan runs only for tables with task panes enabled and is skipped
            ' when the same table and row are selected again.
            If context.DbListObject.ShowTaskPanes Then
                Dim name1 As String = context.ListObjectName
                Dim row1 As Integer = context.CellRow
                If Not String.IsNullOrEmpty(LastTaskPaneLoName) AndAlso String.Equals(LastTaskPaneLoName, name1, StringComparison.Ordinal) AndAlso LastTaskPaneRow = row1 Then Exit Sub

                LastTaskPaneLoName = name1
                LastTaskPaneRow = row1
            Else
                Exit Sub
            End If
#End If

            If Not context.DbListObject.HasImages Then
                Dim value = context.CellValue
                If value Is Nothing OrElse Not (TypeOf value Is String) OrElse Not IsPicture(CStr(value)) Then Exit Sub
                context.DbListObject.HasImages = True
            End If

            'Find web image columns and update
            Dim values = context.ListObjectCellRowValues
            If values Is Nothing Then Exit Sub

            ' Starts with the columns known to have images; each column that shows a picture now
            ' is removed, so what remains are stale parts to clear. With known {WebImage_Photo,
            ' WebImage_Logo} and a URL only in Photo, the Logo part is cleared.
            Dim cl As New HashSet(Of String)(context.DbListObject.WebImageColumns)
            ' The last row of the row-values array is read; for a single row from Excel this is
            ' row 1.
            Dim row As Integer = values.GetUpperBound(0)
            For col As Integer = values.GetLowerBound(1) To values.GetUpperBound(1)
                Dim value = values(row, col)
                If value Is Nothing OrElse Not (TypeOf value Is String) OrElse Not IsPicture(CStr(value)) Then Continue For
                ' The array column index is used directly as the ListColumns index, so the values
                ' must start at the table's first column.
                Dim columnName As String = context.ListObject.ListColumns(col).Name
                Dim fieldName As String = WebImagePrefix & columnName
                ' Columns whose image part the user closed are skipped and are not cleared either,
                ' since they stay out of the add list.
                If TaskPaneManager.IsTaskPartClosed(context, fieldName) Then Continue For
                context.DbListObject.WebImageColumns.Add(fieldName)
                cl.Remove(fieldName)
                TaskPaneManager.AddWebImage(context.ListObject, fieldName, columnName, CStr(value))
                context.DbListObject.HasImages = True
            Next

            TaskPaneManager.ClearTaskParts(context, cl.ToArray)
        End Sub
        ''' <summary>
        ''' Extension matching ignores case, so ".PNG" and ".png" both count.
        ''' </summary>
        Private Shared PictureExtensions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {".jpg", ".jpeg", ".png", ".gif"}
        Private Const WebImagePrefix As String = "WebImage_"
        Private Shared Function IsPicture(value As String) As Boolean
            Dim i0 As Integer = value.LastIndexOf("."c)
            If i0 < 0 Then Return False
            Dim extension As String = value.Substring(i0)
            If Not PictureExtensions.Contains(extension) Then Return False
            For Each v In {"http://", "https://"}
                If value.StartsWith(v, StringComparison.Ordinal) Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Registers the workbook first, then prepares validation lists only when the active sheet
        ''' is a worksheet, since chart sheets have no cells.
        ''' </summary>
        Friend Shared Sub WorkbookOpen(wb As Microsoft.Office.Interop.Excel.Workbook)
            DbApplication.WorkbookAdd(wb)
            Dim sh As Object = wb.ActiveSheet
            If sh Is Nothing OrElse ExcelFunctions.GetSheetType(sh) <> Microsoft.Office.Interop.Excel.XlSheetType.xlWorksheet Then Exit Sub
            Dim ws As Microsoft.Office.Interop.Excel.Worksheet = CType(sh, Microsoft.Office.Interop.Excel.Worksheet)
            dbListEditor.CheckWorksheetHasValidation(ws)
            dbListEditor.ShowListEditor(TryCast(ws.Application.Selection, Microsoft.Office.Interop.Excel.Range), Nothing, Nothing)
        End Sub

        Friend Shared Sub WorkbookNew(wb As Microsoft.Office.Interop.Excel.Workbook)
            DbApplication.WorkbookAdd(wb)
        End Sub

        ''' <summary>
        ''' Same editor refresh as SheetActivate, applied to the active worksheet of the newly
        ''' activated workbook; non-worksheets are left alone.
        ''' </summary>
        Friend Shared Sub WorkbookActivate(wb As Microsoft.Office.Interop.Excel.Workbook)
            Dim sh As Object = wb.ActiveSheet
            If ExcelFunctions.GetSheetType(sh) <> Microsoft.Office.Interop.Excel.XlSheetType.xlWorksheet Then Exit Sub
            Dim dbwb As DbWorkbook = DbApplication.GetDbWorkbook(wb)
            Dim ws As Microsoft.Office.Interop.Excel.Worksheet = CType(sh, Microsoft.Office.Interop.Excel.Worksheet)
            TaskPaneManager.SheetActivate(ws, dbwb)
            dbListEditor.CheckWorksheetHasValidation(ws)
            Dim target As Microsoft.Office.Interop.Excel.Range = TryCast(ws.Application.Selection, Microsoft.Office.Interop.Excel.Range)
            dbCellEditor.ShowCellEditor(target, dbwb)
            dbListEditor.ShowListEditor(target, dbwb, Nothing)
        End Sub

        ''' <summary>
        ''' Leaving the workbook closes the kept-open connection before its task panes are
        ''' deactivated.
        ''' </summary>
        Friend Shared Sub WorkbookDeactivate(wb As Microsoft.Office.Interop.Excel.Workbook)
            CloseOpenedConnection()
            TaskPaneManager.WorkbookDeactivate(wb)
        End Sub

        ''' <summary>
        ''' Task panes are released while the workbook name is still registered, then the workbook
        ''' record is removed.
        ''' </summary>
        Friend Shared Sub WorkbookClose(name As String)
            TaskPaneManager.WorkbookClose(Application, name)
            DbApplication.WorkbookRemove(name)
        End Sub

        Friend Shared Sub WorkbookRename(wb As Microsoft.Office.Interop.Excel.Workbook, oldName As String)
            DbApplication.WorkbookRename(wb, oldName)
        End Sub

        ''' <summary>
        ''' Before Excel writes the file, the connection is closed and named values, the change
        ''' cache, task panes and table definitions are stored in the workbook, in that order.
        ''' </summary>
        Friend Shared Sub WorkbookBeforeSave(wb As Microsoft.Office.Interop.Excel.Workbook)
            CloseOpenedConnection()

            DbValues.Save(wb)
            DbChangeCache.SaveCache(wb)
            TaskPaneManager.SaveTaskPanes(wb)
            DbListObjects.Save(wb)
        End Sub

        ''' <summary>
        ''' Cancel is never set, so closing always proceeds after the named-cell data and loader
        ''' cache are cleared.
        ''' </summary>
        Friend Shared Sub WorkbookBeforeClose(wb As Microsoft.Office.Interop.Excel.Workbook, ByRef Cancel As Boolean)
            CloseOpenedConnection()

            DbNamedCells.ClearWorkbookData(wb)
            DbLoader.ClearCache()
        End Sub

        ''' <summary>
        ''' Task panes follow every sheet; for non-worksheets the cell and list editors are hidden
        ''' because there are no cells to edit.
        ''' </summary>
        Friend Shared Sub SheetActivate(sh As Object)
            Dim dbwb As DbWorkbook = DbApplication.GetDbWorkbook(ExcelFunctions.GetSheetWorkbook(sh))

            TaskPaneManager.SheetActivate(sh, dbwb)

            If ExcelFunctions.GetSheetType(sh) <> Microsoft.Office.Interop.Excel.XlSheetType.xlWorksheet Then
                TaskPaneManager.HideCellEditor(dbwb)
                TaskPaneManager.HideListEditor(dbwb)
                Exit Sub
            End If

            Dim ws As Microsoft.Office.Interop.Excel.Worksheet = CType(sh, Microsoft.Office.Interop.Excel.Worksheet)
            dbListEditor.CheckWorksheetHasValidation(ws)

            Dim target As Microsoft.Office.Interop.Excel.Range = TryCast(ws.Application.Selection, Microsoft.Office.Interop.Excel.Range)
            dbCellEditor.ShowCellEditor(target, dbwb)
            dbListEditor.ShowListEditor(target, dbwb, Nothing)
        End Sub

        Friend Shared Sub SheetDeactivate(sh As Object)
            CloseOpenedConnection()
        End Sub

        ''' <summary>
        ''' Deleting the sheet named "SaveToDB_Data" (exact, case-sensitive match) marks the add-in
        ''' data as removed from the workbook. The per-sheet cleanup below runs for every delete.
        ''' </summary>
        Friend Shared Sub SheetDelete(wb As Microsoft.Office.Interop.Excel.Workbook, names() As String)
            For Each name As String In names
                If String.Equals(name, "SaveToDB_Data") Then
                    DbChangeCache.AddInRemoved(wb)
                    DbListObjects.AddInRemoved(wb)
                    Exit For
                End If
            Next

            DbChangeCache.SheetDelete(wb, names)
            DbListObjects.SheetDelete(wb, names)
            DbNamedCells.SheetDelete(wb, names)
        End Sub

        ''' <summary>
        ''' The change cache is keyed by the Excel workbook, the other stores by the DbWorkbook
        ''' record.
        ''' </summary>
        Friend Shared Sub SheetRename(wb As Microsoft.Office.Interop.Excel.Workbook, oldName As String, newName As String)
            DbChangeCache.SheetRename(wb, oldName, newName)

            Dim dbwb As DbWorkbook = DbApplication.GetDbWorkbook(wb)

            DbListObjects.SheetRename(dbwb, oldName, newName)
            DbNamedCells.SheetRename(dbwb, oldName, newName)
            TaskPaneManager.SheetRename(dbwb, oldName, newName)
        End Sub

        ''' <summary>
        ''' Copied sheets bring their tables and names along, so table definitions are copied and
        ''' the workbook's named-cell data is cleared.
        ''' </summary>
        Friend Shared Sub SheetCopy(wb As Microsoft.Office.Interop.Excel.Workbook, newSheets() As String)
            DbListObjects.SheetCopy(wb, newSheets)
            DbNamedCells.ClearWorkbookData(wb)
        End Sub

        Friend Shared Sub SheetCrossCopy(wb As Microsoft.Office.Interop.Excel.Workbook, newSheets() As String, sourceWorkbook As Microsoft.Office.Interop.Excel.Workbook)
            DbListObjects.SheetCrossCopy(wb, newSheets, sourceWorkbook)

            DbNamedCells.ClearWorkbookData(wb)
        End Sub

        ''' <summary>
        ''' The source workbook is looked up by name before the move is processed; both workbooks
        ''' then lose their named-cell data because names moved between them.
        ''' </summary>
        Friend Shared Sub SheetCrossMove(wb As Microsoft.Office.Interop.Excel.Workbook, newSheets() As String, sourceWorkbookName As String, sourceSheets() As String)
            Dim sourceWb As Microsoft.Office.Interop.Excel.Workbook = ExcelFunctions.FindWorkbook(wb.Application, sourceWorkbookName)

            DbListObjects.SheetCrossMove(wb, newSheets, sourceWorkbookName, sourceSheets)

            DbNamedCells.ClearWorkbookData(wb)
            DbNamedCells.ClearWorkbookData(sourceWb)
        End Sub

        ''' <summary>
        ''' Filters the active table on its first column, the row-number column. New only: rows with
        ''' a blank first cell. Changed: the changed row numbers, plus blanks when new is also
        ''' requested. Neither: all filters are cleared and nothing else is done.
        ''' </summary>
        Friend Shared Sub DbFilterChanges(isNew As Boolean, isChanged As Boolean)
            Dim dlo As DbListObject = DbListObjects.GetActiveDbListObject(CType(Application.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet))

            Try
                ' Screen updating is turned off for the whole operation and restored in the
                ' Finally block, even on the early exits below.
                dlo.Application.ScreenUpdating = False
                Try
                    Dim filters As Microsoft.Office.Interop.Excel.AutoFilter = dlo.ListObject.AutoFilter
                    ' ShowAllData raises a COM error when no filter is applied; that case is
                    ' ignored.
                    If Not filters Is Nothing Then filters.ShowAllData()
                Catch ex As COMException

                End Try

                If isNew AndAlso Not isChanged Then
                    dlo.Range.AutoFilter(1, "=", Microsoft.Office.Interop.Excel.XlAutoFilterOperator.xlAnd)
                    Exit Sub
                End If

                If Not isNew AndAlso Not isChanged Then Exit Sub

                Dim changedRows As ISet(Of Integer) = DbChangeCache.GetChangedRows(dlo)
                Dim sl As New List(Of String)
                If Not changedRows Is Nothing Then
                    For Each r As Integer In changedRows
                        sl.Add(r.ToString("G", System.Globalization.CultureInfo.InvariantCulture))
                    Next r
                End If

                ' Changed rows {3, 7} with new rows requested give the criteria "3", "7" and "=".
                If isNew Then sl.Add("=")
                ' With no changed rows and no new rows, "-1" is the only criterion, so the filter
                ' shows no data rows instead of all of them.
                If sl.Count = 0 Then sl.Add("-1")

                dlo.Range.AutoFilter(1, sl.ToArray, Microsoft.Office.Interop.Excel.XlAutoFilterOperator.xlFilterValues)
            Finally
                dlo.Application.ScreenUpdating = True
            End Try
        End Sub

        Friend Shared Sub DbShowSaveSQL()
            Dim dlo As DbListObject = DbListObjects.GetActiveDbListObject(CType(Application.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet))

            DbDataTable.ShowSaveChangesSQL(dlo, False)
        End Sub

        Friend Shared Sub DbShowSaveByMergeSQL()
            ' Uses the same target selection as DbSaveByMerge so the SQL shown is the SQL a merge
            ' save would run.
            DbDataTable.ShowSaveChangesSQL(GetDbListObjectForMerge, True)
        End Sub

        ''' <summary>
        ''' On the "SaveToDB_SQLDebug" sheet the sheet's content is saved through DbCache and False
        ''' is returned; elsewhere the active table's changes are saved and True is returned.
        ''' </summary>
        Friend Shared Function DbSave() As Boolean
            Dim ws As Microsoft.Office.Interop.Excel.Worksheet = CType(Application.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet)
            If ws.Name = "SaveToDB_SQLDebug" Then
                DbCache.SaveToDb(ws)
                Return False
            End If

            DbDataTable.SaveChanges(DbListObjects.GetActiveDbListObject(ws), True, False)
            Return True
        End Function

        Friend Shared Function DbSaveByMerge() As Boolean
            DbDataTable.SaveChanges(GetDbListObjectForMerge, True, True)
            Return True
        End Function

        ''' <summary>
        ''' Picks the merge target: the table under the active cell or the sheet's only table,
        ''' returned when mergeable or a SaveToDB table. The active managed table is used only when
        ''' no such table was found; a found table that cannot merge is still returned.
        ''' </summary>
        Friend Shared Function GetDbListObjectForMerge() As DbListObject
            Dim ws As Microsoft.Office.Interop.Excel.Worksheet = CType(Application.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet)
            Dim dlo As DbListObject = Nothing
            Dim lo As Microsoft.Office.Interop.Excel.ListObject = Application.ActiveCell.ListObject
            If lo Is Nothing AndAlso ws.ListObjects.Count = 1 Then lo = ws.ListObjects(1)
            If Not lo Is Nothing Then
                dlo = DbListObjects.GetDbListObject(lo)
                If dlo.IsMergeable OrElse dlo.IsSaveToDbTable Then Return dlo
            End If
            If dlo Is Nothing Then dlo = DbListObjects.GetActiveDbListObject(ws)
            Return dlo
        End Function

        ''' <summary>
        ''' Shows the failure message in a dialog; it returns True either way.
        ''' </summary>
        Friend Shared Function DbSaveSheet(ws As Microsoft.Office.Interop.Excel.Worksheet) As Boolean
            Dim message As String = Nothing
            If Not DbSaveSheet(ws, message) Then
                MsgBox(message, MsgBoxStyle.Exclamation, "SaveToDB Save Changes")
            End If
            Return True
        End Function

        ''' <summary>
        ''' Saves each editable table on the sheet (the active sheet when ws is Nothing) and stops
        ''' at the first failure, leaving its message; tables after it are not saved.
        ''' </summary>
        Friend Shared Function DbSaveSheet(ws As Microsoft.Office.Interop.Excel.Worksheet, ByRef message As String) As Boolean
            If ws Is Nothing Then ws = DirectCast(Application.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet)

            For Each dlo As DbListObject In DbListObjects.GetListObjects(ws)
                If dlo.IsEditable Then
                    If Not DbDataTable.SaveChanges(dlo, True, False, message) Then Return False
                End If
            Next dlo

            Return True
        End Function

        ''' <summary>
        ''' With no active managed table there is nothing to load and True is returned. Declining to
        ''' save pending changes returns False without reloading.
        ''' </summary>
        Friend Shared Function DbLoad(reloadObjectInformation As Boolean) As Boolean
            Dim dlo As DbListObject = DbListObjects.GetActiveDbListObject(CType(Application.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet))
            If dlo Is Nothing Then Return True

            If Not DbDataTable.CheckAndSaveChanges(dlo) Then Return False
            Return DbDataTable.ReloadQuery(dlo, reloadObjectInformation, False)
        End Function

        ''' <summary>
        ''' Reloads every managed table on the active sheet with object information refreshed,
        ''' stopping at the first declined save or failed reload.
        ''' </summary>
        Friend Shared Function DbLoadSheet() As Boolean
            Dim ws As Microsoft.Office.Interop.Excel.Worksheet = CType(Application.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet)

            For Each dlo As DbListObject In DbListObjects.GetListObjects(ws)
                If Not DbDataTable.CheckAndSaveChanges(dlo) Then Return False
                If Not DbDataTable.ReloadQuery(dlo, True, False) Then Return False
            Next dlo

            Return True
        End Function

        ''' <summary>
        ''' Returns False for non-worksheets or sheets without a managed table; otherwise the query
        ''' list for that table's connection is reloaded.
        ''' </summary>
        Friend Shared Function ReloadQueryList() As Boolean
            Dim sh As Object = Application.ActiveSheet
            If sh Is Nothing OrElse ExcelFunctions.GetSheetType(sh) <> Microsoft.Office.Interop.Excel.XlSheetType.xlWorksheet Then Return False

            Dim dlo As DbListObject = DbListObjects.GetActiveDbListObject(CType(sh, Microsoft.Office.Interop.Excel.Worksheet))
            If dlo Is Nothing Then Return False

            DbQueryList.ReloadQueryList(dlo.Workbook, dlo.Connection, dlo.QueryList)
            Return True
        End Function

        ''' <summary>
        ''' Empty names are ignored. The message box shows only when the inner call returns False;
        ''' cancellations return True and stay silent.
        ''' </summary>
        Friend Shared Function ChangeQuery(queryObject As String) As Boolean
            If String.IsNullOrEmpty(queryObject) Then Return False

            Dim dlo As DbListObject = DbListObjects.GetActiveDbListObject(CType(Application.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet))

            Dim message As String = Nothing
            If Not ChangeQuery(dlo, queryObject, message) Then
                MsgBox(message, MsgBoxStyle.Exclamation, "SaveToDB InsertListObject")
            End If
            Return True
        End Function

        ''' <summary>
        ''' Pending changes are handled first; declining counts as a cancel, which returns True with
        ''' a "Canceled" message.
        ''' </summary>
        Friend Shared Function ChangeQuery(sd As DbListObject, queryObject As String, ByRef message As String) As Boolean
            If Not DbDataTable.CheckAndSaveChanges(sd) Then
                message = LocalizationManager.GetString("Canceled")
                Return True
            End If

            Dim ooi As DbObjectInfo = DbQueryList.GetObjectInfo(sd.Workbook, sd.Connection, sd.QueryList, queryObject)
            If ooi Is Nothing Then
                message = LocalizationManager.GetString("Object ""{0}"" not found", queryObject)
                Return False
            End If

            If DbDataTable.InsertListObjectFromQueryList(sd, ooi, message) Then Return True
            ' Both statements after Then are conditional: an insert that failed without a message
            ' counts as a cancel; one with a message returns False.
            If String.IsNullOrEmpty(message) Then message = LocalizationManager.GetString("Canceled") : Return True

            Return False
        End Function

        ''' <summary>
        ''' Applies a ribbon parameter value to the active table's connected object and reloads it.
        ''' On success the ribbon keeps the new value; otherwise ribbonValue is set back to the
        ''' previous value rv1. Nothing happens while Excel is in cell edit mode. It always returns
        ''' True.
        ''' </summary>
        Friend Shared Function ChangeParameter(parameterName As String, ByRef ribbonValue As String) As Boolean
            Dim sh As Microsoft.Office.Interop.Excel.Worksheet = CType(Application.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet)
            Dim wb As Microsoft.Office.Interop.Excel.Workbook = CType(sh.Parent, Microsoft.Office.Interop.Excel.Workbook)

            Dim dlo1 As DbListObject = DbListObjects.GetActiveDbListObject(sh)
            Dim lo1 As DbListObject = dlo1.ConnectedObject

            Dim rv1 As String = lo1.CommandRibbonValue(parameterName)

            If Not Application.AppInEditMode Then
                ' Values that do not match the parameter's data type are rejected with a message
                ' naming the type and are not stored.
                If Not lo1.CheckCommandRibbonValue(parameterName, ribbonValue) Then
                    Dim dataType As String = lo1.GetCommandValueDataType(parameterName)
                    MsgBox(LocalizationManager.GetString("The value is not match {0} format", dataType), MsgBoxStyle.Exclamation, Nothing)
                ElseIf DbDataTable.CheckAndSaveChanges(lo1) Then
                    lo1.CommandRibbonValue(parameterName) = ribbonValue
                    ' The reload may rebuild the table, so its name is taken now and the object is
                    ' looked up again afterwards.
                    Dim name1 As String = lo1.LastListObjectName

                    sh = lo1.Worksheet
                    If DbDataTable.ReloadQuery(lo1, False, False) Then
                        Dim dlo2 As DbListObject = DbListObjects.GetDbListObjectByName(wb, name1)
                        If Not dlo2 Is Nothing Then lo1 = dlo2

                        ' The reloaded parameter value goes to the named cell with the parameter's
                        ' name, and the ribbon text to the one with a "__name" suffix: parameter
                        ' Region set to "West" updates "Region" and "Region__name".
                        Dim pValue As Object = lo1(parameterName)
                        DbNamedCells.UpdateNamedCell(sh, parameterName, pValue)
                        DbNamedCells.UpdateNamedCell(sh, parameterName & "__name", ribbonValue)

                        ' A pivot table fed by a connected table is refreshed after its source
                        ' reloads; refresh COM errors are only traced.
                        If dlo1.IsPivotTable AndAlso Not dlo1.ConnectedObject.ListObject Is Nothing Then
                            Try
                                dlo1.PivotTable.RefreshTable()
                            Catch ex As COMException
                                Trace.WriteLine(ex.Message & vbCrLf & ex.StackTrace)
                            End Try
                        End If

                        Return True
                    End If

                    ' After a failed reload the previous value is restored and the rejected value
                    ' is removed from the ribbon history.
                    lo1.CommandRibbonValue(parameterName) = rv1
                    lo1.RemoveRibbonValue(parameterName, ribbonValue)
                End If
            End If

            ribbonValue = rv1
            Return True
        End Function

        ''' <summary>
        ''' Opens the save dialog modally for the given workbook, or the active one when wb is
        ''' Nothing; it always returns False.
        ''' </summary>
        Friend Shared Function RunFormSaveAll(wb As Microsoft.Office.Interop.Excel.Workbook) As Boolean
            Using f As New SaveToDB.Forms.FormSaveLoad
                f.DialogMode = Forms.FormSaveLoad.FormSaveLoadMode.Save
                f.Workbook = If(wb Is Nothing, Application.ActiveWorkbook, wb)
                f.ShowDialog()
            End Using
            Return False
        End Function

        Friend Shared Function RunFormLoadAll(wb As Microsoft.Office.Interop.Excel.Workbook) As Boolean
            Using f As New SaveToDB.Forms.FormSaveLoad
                f.DialogMode = Forms.FormSaveLoad.FormSaveLoadMode.Load
                f.Workbook = If(wb Is Nothing, Application.ActiveWorkbook, wb)
                f.ShowDialog()
            End Using

            Return False
        End Function

        ''' <summary>
        ''' Loads object metadata first when required; a load failure is shown and returns True. The
        ''' table is reloaded only when editing the parameters changed its command text.
        ''' </summary>
        Friend Shared Function RunFormParameters() As Boolean
            Dim dlo As DbListObject = DbListObjects.GetActiveDbListObject(CType(Application.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet))

            If Not DbDataTable.CheckAndSaveChanges(dlo) Then Return False

            If dlo.MetaDataRequired AndAlso Not DbLoader.LoadObjectInformation(dlo) Then
                MsgBox(DbLoader.LastMessage, MsgBoxStyle.Exclamation, "SaveToDB Reload Query")
                Return True
            End If

            If Not dlo.EditParameters(False) Then Return True

            If dlo.CommandTextChanged Then DbDataTable.ReloadQuery(dlo, False, False)

            Return True
        End Function

        ''' <summary>
        ''' Chooses what to export: with neither a managed nor an Excel table under the cell, the
        ''' sheet's only table; otherwise the managed table when no other table is under the cell or
        ''' when both are the same table; otherwise the Excel table under the cell.
        ''' </summary>
        Friend Shared Function RunFormSaveTableDataAs() As Boolean
            Dim ws As Microsoft.Office.Interop.Excel.Worksheet = CType(Application.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet)
            Dim dlo As DbListObject = DbListObjects.GetActiveDbListObject(ws)
            Dim lo As Microsoft.Office.Interop.Excel.ListObject = Application.ActiveCell.ListObject
            If dlo Is Nothing AndAlso lo Is Nothing Then
                If ws.ListObjects.Count = 1 Then
                    lo = ws.ListObjects(1)
                    DbSaveAs.SaveTableDataAs(lo)
                End If
            ElseIf lo Is Nothing Then
                DbSaveAs.SaveTableDataAs(dlo)
            ElseIf dlo Is Nothing Then
                DbSaveAs.SaveTableDataAs(lo)
            ElseIf dlo.ListObject.Name = lo.Name Then
                DbSaveAs.SaveTableDataAs(dlo)
            Else
                DbSaveAs.SaveTableDataAs(lo)
            End If

            Return False
        End Function

        ''' <summary>
        ''' The file name chosen in the dialog is stored on the table and the workbook's table
        ''' definitions are saved so the name persists; empty results leave the stored name
        ''' unchanged.
        ''' </summary>
        Friend Shared Function RunFormSaveQueryDataAs() As Boolean
            Dim dlo As DbListObject = DbListObjects.GetActiveDbListObject(CType(Application.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet))

            Dim result As String = dlo.SaveAsFileName

            If Not DbSaveAs.SaveQueryDataAs(dlo, result) Then Return False

            If String.IsNullOrEmpty(result) Then Return False

            dlo.SaveAsFileName = result
            DbListObjects.SaveInWorkbook(dlo.DbWorkbook)

            Return False
        End Function

        ''' <summary>
        ''' This and the following wizard commands open the same connection wizard and differ only
        ''' in the dialog mode passed.
        ''' </summary>
        Friend Shared Function RunConnectionWizard() As Boolean
            Return Forms.DbConnectionWizard.RunConnectionWizard(Application, Galtario.ConnectionWizard.ConnectDialogMode.ConnectTables)
        End Function

        Friend Shared Function RunPivotConnectionWizard() As Boolean
            Return Forms.DbConnectionWizard.RunConnectionWizard(Application, Galtario.ConnectionWizard.ConnectDialogMode.ConnectPivot)
        End Function

        Friend Shared Function RunConfigureQueryWizard() As Boolean
            Return Forms.DbConnectionWizard.RunConnectionWizard(Application, Galtario.ConnectionWizard.ConnectDialogMode.ConfigureQuery)
        End Function

        Friend Shared Function RunConfigureQueryListWizard() As Boolean
            Return Forms.DbConnectionWizard.RunConnectionWizard(Application, Galtario.ConnectionWizard.ConnectDialogMode.ConfigureQueryList)
        End Function

        Friend Shared Function RunPublishWizard() As Boolean
            Return Forms.DbConnectionWizard.RunConnectionWizard(Application, Galtario.ConnectionWizard.ConnectDialogMode.PublishQuery)
        End Function

        Friend Shared Function RunMergeWizard() As Boolean
            Return Forms.DbConnectionWizard.RunConnectionWizard(Application, Galtario.ConnectionWizard.ConnectDialogMode.MergeData)
        End Function

        Friend Shared Function RunChangeConnectionWizard() As Boolean
            Return Forms.DbConnectionWizard.RunConnectionWizard(Application, Galtario.ConnectionWizard.ConnectDialogMode.SetupServers)
        End Function

        Friend Shared Function RunManageFrameworkWizard() As Boolean
            Return Forms.DbConnectionWizard.RunConnectionWizard(Application, Galtario.ConnectionWizard.ConnectDialogMode.ConnectLogin)
        End Function

        Friend Shared Function RunMakeFrameworkWorkbook() As Boolean
            Return Forms.DbConnectionWizard.RunConnectionWizard(Application, Galtario.ConnectionWizard.ConnectDialogMode.MakeFramework)
        End Function

        ''' <summary>
        ''' Runs a tool string chosen by its form: a "cmd " prefix runs a command, ".exe" starts a
        ''' program, ".chm" opens help, and ".xltx" or ".xls" anywhere after the first character
        ''' (".xls", ".xlsx", ".xlsm") creates a workbook from a resource file. Only a program found
        ''' in a searched folder returns True.
        ''' </summary>
        Friend Shared Function RunTool(tool As String) As Boolean
            If String.IsNullOrEmpty(tool) Then Return False

            If tool.StartsWith("cmd ", StringComparison.OrdinalIgnoreCase) Then
                ' Commands run in the add-in assembly's folder, taken from its code base URI.
                Dim directory As String = IO.Path.GetDirectoryName(New Uri(System.Reflection.Assembly.GetExecutingAssembly.CodeBase).LocalPath)
                Dim report As String = Nothing
                If Not ExecuteHelper.ExecuteCmd(tool, directory, report) Then MsgBox(tool & vbCr & vbCr & report, MsgBoxStyle.Exclamation)
            ElseIf tool.EndsWith(".exe", StringComparison.OrdinalIgnoreCase) OrElse tool.IndexOf(".exe ", StringComparison.OrdinalIgnoreCase) > 0 Then
                Dim directory As String = IO.Path.GetDirectoryName(New Uri(System.Reflection.Assembly.GetExecutingAssembly.CodeBase).LocalPath)
                Dim report As String = Nothing

                Dim fileName As String = ExecuteHelper.GetCommandFileName(tool)

                If Not String.IsNullOrEmpty(fileName) Then
                    ' The program is searched in the add-in folder and two sibling folders and
                    ' started from the first that has it; otherwise it is started from the add-in
                    ' folder.
                    For Each dir As String In {directory, directory & "\..\RealTimeToDB", directory & "\..\RealTimeToExcel"}
                        If IO.File.Exists(IO.Path.Combine(dir, fileName)) Then
                            If Not ExecuteHelper.StartProcess(tool, dir, report) Then MsgBox(tool & vbCr & vbCr & report, MsgBoxStyle.Exclamation)
                            Return True
                        End If
                    Next
                End If

                If Not ExecuteHelper.StartProcess(tool, directory, report) Then MsgBox(tool & vbCr & vbCr & report, MsgBoxStyle.Exclamation)
            ElseIf tool.EndsWith(".chm", StringComparison.OrdinalIgnoreCase) Then
                Dim directory As String = IO.Path.GetDirectoryName(New Uri(System.Reflection.Assembly.GetExecutingAssembly.CodeBase).LocalPath)
                Dim filePath As String = Nothing
                For Each dir As String In {directory, directory & "\..\RealTimeToDB", directory & "\..\RealTimeToExcel"}
                    ' Help files are searched in the same three folders for the current UI
                    ' culture.
                    filePath = AppHelp.FindHelpFile(dir, tool, LocalizationManager.CultureInfo)
                    If Not String.IsNullOrEmpty(filePath) AndAlso IO.File.Exists(filePath) Then Exit For
                Next
                If String.IsNullOrEmpty(filePath) Then MsgBox(LocalizationManager.GetString("File {0} does not exist", tool), MsgBoxStyle.Exclamation) : Return False
                StartProcess(filePath)
            ElseIf tool.EndsWith(".xltx", StringComparison.OrdinalIgnoreCase) OrElse tool.IndexOf(".xls", StringComparison.OrdinalIgnoreCase) > 0 Then
                ' The workbook or template is resolved per UI language; a resolved file already
                ' open under the same full name is not opened again.
                Dim workbookFileName As String = FindResourceFile(tool, LocalizationManager.CultureInfo.TwoLetterISOLanguageName)
                For Each wb As Microsoft.Office.Interop.Excel.Workbook In Application.Workbooks
                    If wb.FullName = workbookFileName Then Return False
                Next

                Application.Workbooks.Add(workbookFileName)
            End If

            Return False
        End Function

        ''' <summary>
        ''' Holds the modeless workbook info form; each call creates and shows a new instance.
        ''' </summary>
        Private Shared formWorkbookInfo As Forms.FormWorkbookInfo = Nothing
        Friend Shared Function RunFormOptions(startTab As Integer) As Boolean
            Dim wb As Microsoft.Office.Interop.Excel.Workbook = Application.ActiveWorkbook

            Using f As New Forms.FormOptions
                f.Application = Application

                If Not wb Is Nothing Then
                    f.ActiveDbWorkbook = DbApplication.GetDbWorkbook(wb)
                    f.StartTab = startTab
                End If
                ' Only OK reloads the options and returns True, which tells the caller to refresh.
                If f.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    LoadOptions()
                    Return True
                End If
            End Using

            Return False
        End Function

        Friend Shared Function RunFormTableFormats() As Boolean
            Using f As New Forms.FormTableFormats
                f.Application = Application
                f.ShowDialog()
            End Using

            Return False
        End Function

        Friend Shared Function RunFormWorkbookInfo() As Boolean
            formWorkbookInfo = New Forms.FormWorkbookInfo
            formWorkbookInfo.Application = Application
            formWorkbookInfo.Show()

            Return False
        End Function

        Friend Shared Function RunFormRegister(product As String) As Boolean
            Dim sc As String = "RegisterProduct.exe"
            ' The argument is the product name; for "SaveToDB" (any case) a space and the
            ' Major.Minor version from GetAssemblyVersion are appended.
            Dim al As String = product & If(String.Equals(product, "SaveToDB", StringComparison.OrdinalIgnoreCase), " " & GetAssemblyVersion(System.Reflection.Assembly.GetExecutingAssembly), "")
            Dim directory As String = ExecuteHelper.GetExecutingAssemblyDirectory()
            Dim report As String = Nothing
            If Not ExecuteHelper.StartProcess(sc, al, directory, report) Then
                MsgBox(report, MsgBoxStyle.Exclamation)
            End If

            Return True
        End Function

        ''' <summary>
        ''' Runs silent registration only when both the registration file and the command-line
        ''' registrar exist next to the assembly; the result is ignored.
        ''' </summary>
        Friend Shared Sub RunAutoRegister()
            Dim directory As String = ExecuteHelper.GetExecutingAssemblyDirectory()
            Dim cmdl As String = "savetodb_reg.reg"
            If IO.File.Exists(IO.Path.Combine(directory, cmdl)) AndAlso IO.File.Exists(IO.Path.Combine(directory, "RegisterProductCmd.exe")) Then
                Dim sc As String = "RegisterProductCmd.exe"
                Dim al As String = "savetodb " & cmdl
                Dim report As String = Nothing
                ExecuteHelper.StartProcess(sc, al, directory, report)
            End If
        End Sub

        Friend Shared Function RunFormRate() As Boolean
            Using f As New Forms.FormRate
                f.ShowDialog()
            End Using

            Return False
        End Function

        Friend Shared Function RunFormAbout() As Boolean
            Using f As New Forms.FormAbout
                f.ShowDialog()
            End Using

            Return False
        End Function

        ''' <summary>
        ''' Opens the localized e-mail file through the shell and shows a message when no program
        ''' can start it.
        ''' </summary>
        Friend Shared Function RunFormRecommend() As Boolean
            If Not StartProcess(FindResourceFile("\Resources\savetodb-rec-en.eml", LocalizationManager.CultureInfo.TwoLetterISOLanguageName)) Then
                MsgBox(LocalizationManager.GetString("Thank you!\r\nUnfortunately e-mail program can't be started automatically.\r\nYou welcome to use your favouite e-mail program started manually."), MsgBoxStyle.Exclamation)
            End If
            Return False
        End Function

        ''' <summary>
        ''' Finds a language-specific resource next to the assembly.
        ''' "\Resources\savetodb-rec-en.eml" with language "de" gives base "savetodb-rec-" and
        ''' tries, in order, Resources\savetodb-rec-de.eml, -en.eml, savetodb-rec-.eml, then the
        ''' same three names in the assembly folder. Returns Nothing when none exists.
        ''' </summary>
        Friend Shared Function FindResourceFile(fileName As String, language As String) As String
            If String.IsNullOrEmpty(fileName) Then Return Nothing

            ' A leading backslash is removed so Path.Combine treats the name as relative to the
            ' assembly folder.
            If fileName.StartsWith("\", StringComparison.Ordinal) Then fileName = fileName.Substring(1)

            Dim directory As String = IO.Path.GetDirectoryName(New Uri(System.Reflection.Assembly.GetExecutingAssembly.CodeBase).LocalPath)

            Dim defaultResPath As String = IO.Path.GetDirectoryName(IO.Path.Combine(directory, fileName))
            Dim defaultFileName As String = IO.Path.GetFileNameWithoutExtension(fileName)
            ' A trailing "en" in the name is treated as the language tag and stripped, so the
            ' language code can be appended in its place.
            Dim baseName As String = If(defaultFileName.EndsWith("en", StringComparison.OrdinalIgnoreCase), defaultFileName.Substring(0, defaultFileName.Length - 2), defaultFileName)
            Dim extension As String = IO.Path.GetExtension(fileName)

            For Each resPath As String In {defaultResPath, directory}
                For Each lang As String In {language, "en", ""}
                    Dim resName As String = resPath & "\" & baseName & lang & extension
                    If IO.File.Exists(resName) Then Return resName
                Next

                ' When the resource sits directly in the assembly folder, both search paths are
                ' the same folder and the second pass is skipped.
                If resPath = directory AndAlso defaultResPath = directory Then Exit For
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Opens a file or document through the shell; returns False for empty names, when no
        ''' program is associated (Win32Exception) or when the file is missing.
        ''' </summary>
        Friend Shared Function StartProcess(fileName As String) As Boolean
            If String.IsNullOrEmpty(fileName) Then Return False

            Try
                Process.Start(fileName)
                Return True
            Catch ex As ComponentModel.Win32Exception
            Catch ex As IO.FileNotFoundException
            End Try

            Return False
        End Function

        ''' <summary>
        ''' Only major and minor are used, formatted with the invariant culture, e.g. "3.2".
        ''' </summary>
        Friend Shared Function GetAssemblyVersion(asm As Reflection.Assembly) As String
            Dim version As Version = asm.GetName.Version
            Return String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0}.{1}", _
                                 version.Major, version.Minor)
        End Function

        ''' <summary>
        ''' Turns task panes on or off for the table under the active cell or, failing that, the
        ''' sheet's active managed table. When turned on, each SelectionChange handler's
        ''' LastCommandText is cleared before the parts are rebuilt; pictures and handlers run at
        ''' once only when the cell is inside a table. It always returns False.
        ''' </summary>
        Friend Shared Function ChangeOptionShowTaskPanes(state As Boolean) As Boolean
            Dim r As Microsoft.Office.Interop.Excel.Range = Application.ActiveCell
            Dim l1 As Microsoft.Office.Interop.Excel.ListObject = r.ListObject
            Dim ctx As ListObjectContext
            Dim dlo As DbListObject

            If Not l1 Is Nothing Then
                ctx = New ListObjectContext(Application.ActiveCell)
                dlo = ctx.DbListObject
            Else
                dlo = DbListObjects.GetActiveDbListObject(r.Worksheet)
                If dlo Is Nothing Then Return False

                ctx = New ListObjectContext(dlo.ListObject)
            End If
            If dlo Is Nothing Then Return False

            dlo.ShowTaskPanes = state
            If dlo.ShowTaskPanes Then
                TaskPaneManager.ResetListObjectTaskParts(ctx)

                For Each h As DbHandlerInfo In dlo.Handlers
                    If h.EventType = DbHandlerInfo.DbEventType.SelectionChange Then h.LastCommandText = Nothing
                Next

                If Not l1 Is Nothing Then
                    ShowPictures(ctx)
                    DbHandlers.SelectionChange(ctx, True)
                End If
            Else
                TaskPaneManager.CloseListObjectTaskParts(ctx)
            End If

            Return False
        End Function

        ''' <summary>
        ''' Shows the cell editor for the active cell or hides it, following the current
        ''' ShowCellEditor option.
        ''' </summary>
        Friend Shared Function ChangeOptionShowCellEditor() As Boolean
            Dim wb As DbWorkbook = DbApplication.GetDbWorkbook(Application.ActiveWorkbook)

            If TableViews.DvOptions.ShowCellEditor Then
                dbCellEditor.ShowCellEditor(Application.ActiveCell, wb)
            Else
                TaskPaneManager.HideCellEditor(wb)
            End If

        End Function

        ''' <summary>
        ''' Shows the list editor for the current selection or hides it, following the current
        ''' ShowListEditor option.
        ''' </summary>
        Friend Shared Function ChangeOptionShowValidationList() As Boolean
            Dim wb As DbWorkbook = DbApplication.GetDbWorkbook(Application.ActiveWorkbook)

            If TableViews.DvOptions.ShowListEditor Then
                dbListEditor.ShowListEditor(TryCast(Application.Selection, Microsoft.Office.Interop.Excel.Range), wb, Nothing)
            Else
                TaskPaneManager.HideListEditor(wb)
            End If

        End Function

        ''' <summary>
        ''' Returns the table under the active cell or, unlike the single-table fallbacks elsewhere,
        ''' the first table on the active sheet even when there are several; Nothing when the sheet
        ''' has none.
        ''' </summary>
        Private Shared Function GetActiveListObject() As Microsoft.Office.Interop.Excel.ListObject
            Dim lo As Microsoft.Office.Interop.Excel.ListObject = Application.ActiveCell.ListObject
            If Not lo Is Nothing Then Return lo

            Dim ws As Microsoft.Office.Interop.Excel.Worksheet = DirectCast(Application.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet)
            If ws.ListObjects.Count = 0 Then Return Nothing

            lo = ws.ListObjects(1)
            Return lo
        End Function

        Friend Shared Sub CheckActiveCellCursor(lo As Microsoft.Office.Interop.Excel.ListObject)
            CheckActiveCellCursor(DbListObjects.GetDbListObject(lo))
        End Sub

        ''' <summary>
        ''' Only a cursor row of 0 (not yet set) is filled, and only from a single-cell selection
        ''' inside the table.
        ''' </summary>
        Friend Shared Sub CheckActiveCellCursor(sd As DbListObject)
            If sd.CursorRow = 0 Then

                Dim app As Microsoft.Office.Interop.Excel.Application = sd.Application
                Dim ctx As New ListObjectContext(app.ActiveCell)
                If ctx.IsOneCell Then
                    sd.UpdateCursorRow(ctx.ListObjectCellRow)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Places a label and a named value cell for each table column at a cell the user picks,
        ''' starting from the cursor row's values. Names follow the
        ''' field_&lt;table&gt;_&lt;header&gt; form that ChangeFields parses. The prompt repeats
        ''' until the user cancels or picks a spot clear of tables.
        ''' </summary>
        Friend Shared Function RunAddFormFields() As Boolean
            Dim lo As Microsoft.Office.Interop.Excel.ListObject = GetActiveListObject()
            If lo Is Nothing Then Return False

            CheckActiveCellCursor(lo)

            Dim ws As Microsoft.Office.Interop.Excel.Worksheet = DirectCast(lo.Parent, Microsoft.Office.Interop.Excel.Worksheet)

            Dim app As Microsoft.Office.Interop.Excel.Application = lo.Application
            ' The default is two columns right of the table's right edge on its header row: a
            ' four-column table at A1 defaults to G1.
            Dim defaultCell As String = CType(lo.Range.Cells(1, 1), Microsoft.Office.Interop.Excel.Range).Offset(0, lo.ListColumns.Count + 2).Address
            Dim targetCell As Microsoft.Office.Interop.Excel.Range = Nothing
            While targetCell Is Nothing
                ' Type 8 makes the input box return a Range, or False on cancel, which IsReference
                ' rejects and so ends the command.
                Dim result As Object = app.InputBox(LocalizationManager.GetString("Select a cell to insert table fields"), Type:=8, Default:=defaultCell)
                If Not IsReference(result) Then Return False

                targetCell = DirectCast(result, Microsoft.Office.Interop.Excel.Range)
                defaultCell = targetCell.Address

                ' The block checked runs from one row and column before the pick (not past row or
                ' column 1) to one row per column below and two columns right, covering the labels
                ' and values to be written.
                If Not ws.Range(targetCell.Offset(If(targetCell.Row = 1, 0, -1), If(targetCell.Column = 1, 0, -1)), targetCell.Offset(lo.ListColumns.Count, 2)).ListObject Is Nothing Then
                    MsgBox(LocalizationManager.GetString("Select a region that not intersects with any table."), MsgBoxStyle.Critical)
                    targetCell = Nothing
                Else
                    'Select the cell in case several cells are selected
                    targetCell = CType(targetCell.Cells(1, 1), Microsoft.Office.Interop.Excel.Range)
                End If
            End While

            Dim lo1 As DbListObject = DbListObjects.GetDbListObject(lo)
            Dim ht As IDictionary(Of String, String) = lo1.HeaderTranslations

            Dim lineNumber As Integer = lo1.CursorRow
            ' With no cursor row set, row 1 is used and stored as the cursor.
            If lineNumber < 1 Then lineNumber = 1 : lo1.UpdateCursorRow(1)

            ' Names already defined for this table are collected so repeated runs add only missing
            ' fields.
            Dim ncnl As IList(Of String) = DbNamedCells.GetListObjectFieldCellNames(lo)
            Dim ncn As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each nc In ncnl
                ncn.Add(nc)
            Next

            Dim sourceValues As Object(,)
            ' One column gives a scalar Value, so a 2D array is built with the value at (1, 1);
            ' otherwise the cursor row of the body is read, or the range's second row when the
            ' table has no body.
            If lo.ListColumns.Count = 1 Then
                sourceValues = New Object(1, 1) {}
                sourceValues(1, 1) = CType(lo.Range.Cells(2, 1), Microsoft.Office.Interop.Excel.Range).Value
            ElseIf Not lo.DataBodyRange Is Nothing Then
                sourceValues = CType(CType(lo.DataBodyRange.Rows(lineNumber), Microsoft.Office.Interop.Excel.Range).Value, Object(,))
            Else
                sourceValues = CType(CType(lo.Range.Rows(2), Microsoft.Office.Interop.Excel.Range).Value, Object(,))
            End If

            Dim columnNumber As Integer = 0
            Dim tableName As String = lo.Name
            Dim column As Integer = targetCell.Column
            Dim row As Integer = targetCell.Row
            For Each listcolumn As Microsoft.Office.Interop.Excel.ListColumn In lo.ListColumns
                columnNumber = columnNumber + 1
                ' The row-number column is never given a field.
                If columnNumber = 1 AndAlso lo.HasRowNumbers Then Continue For

                Dim headerName As String = Nothing
                If Not ht.TryGetValue(listcolumn.Name, headerName) Then headerName = listcolumn.Name
                ' Spaces are removed from the translated header: "Unit Price" in table "Orders"
                ' becomes "field_Orders_UnitPrice".
                headerName = headerName.Replace(" ", "")

                Dim fieldName As String = "field_" & tableName & "_" & headerName
                If ncn.Contains(fieldName) Then Continue For

                ncn.Add(fieldName)
                Try
                    ' The value goes one column right of the label; rows whose value cell already
                    ' has a name are skipped by moving down.
                    Dim cell As Microsoft.Office.Interop.Excel.Range = CType(ws.Cells(row, column + 1), Microsoft.Office.Interop.Excel.Range)
                    While DbNamedCells.GetCellNames(cell).Count > 0
                        row += 1
                        cell = CType(ws.Cells(row, column + 1), Microsoft.Office.Interop.Excel.Range)
                    End While

                    CType(ws.Cells(row, column + 0), Microsoft.Office.Interop.Excel.Range).Value = listcolumn.Name
                    cell.Value = sourceValues(1, columnNumber)
                    ws.Names.Add(fieldName, cell)
                Catch ex As COMException

                End Try
                row += 1
            Next

            ' Named-cell data is cleared so the new names are found on the next lookup.
            DbNamedCells.ClearWorkbookData(CType(ws.Parent, Microsoft.Office.Interop.Excel.Workbook))

            ' The label column is auto-fitted twice and capped at width 500.
            For pass As Integer = 0 To 1
                With CType(ws.Columns(column + 0), Microsoft.Office.Interop.Excel.Range)
                    .AutoFit()
                    If CDbl(.ColumnWidth) > 500 Then .ColumnWidth = 500
                End With
            Next

            Return True
        End Function

        Friend Shared Function RunRemoveFormFields() As Boolean
            Dim lo As Microsoft.Office.Interop.Excel.ListObject = GetActiveListObject()
            If lo Is Nothing Then Return False

            ' Deletes the field cells that RunAddFormFields created for the active table.
            DbNamedCells.DeleteTableFields(lo)

            Return False
        End Function

        Friend Shared Function RunCleanNamedCells() As Boolean
            Dim wb As Microsoft.Office.Interop.Excel.Workbook = Application.ActiveWorkbook
            DbNamedCells.CleanNamedCells(wb)
            Return False
        End Function

        Friend Shared Function RunAddTableCursor() As Boolean
            Dim lo As Microsoft.Office.Interop.Excel.ListObject = GetActiveListObject()
            If lo Is Nothing Then Return False

            Return RunAddTableCursor(DbListObjects.GetDbListObject(lo))
        End Function

        ''' <summary>
        ''' Sets the cursor row from the active cell if needed, draws the cursor at that row, then
        ''' lets the table find its cursor cell again.
        ''' </summary>
        Friend Shared Function RunAddTableCursor(sd As DbListObject) As Boolean
            If sd Is Nothing Then Return False

            CheckActiveCellCursor(sd)

            DbCursor.AddTableCursor(sd.ListObject, sd.CursorRow)

            sd.FindCursorCell()

            Return False
        End Function

        Friend Shared Function RunRemoveTableCursor() As Boolean
            Dim lo As Microsoft.Office.Interop.Excel.ListObject = GetActiveListObject()
            If lo Is Nothing Then Return False

            Return RunRemoveTableCursor(DbListObjects.GetDbListObject(lo))
        End Function

        Friend Shared Function RunRemoveTableCursor(sd As DbListObject) As Boolean
            If sd Is Nothing Then Return False

            DbCursor.RemoveTableCursor(sd.ListObject)

            ' The table looks for its cursor cell again so it no longer refers to the removed one.
            sd.FindCursorCell()

            Return False
        End Function

        ''' <summary>
        ''' Only worksheets are handled; any other active sheet returns False.
        ''' </summary>
        Friend Shared Function RunCleanPivotItems() As Boolean
            Dim sh As Object = Application.ActiveSheet
            If sh Is Nothing OrElse ExcelFunctions.GetSheetType(sh) <> Microsoft.Office.Interop.Excel.XlSheetType.xlWorksheet Then Return False

            Return dbPivotTable.CleanPivotItems(CType(sh, Microsoft.Office.Interop.Excel.Worksheet))
        End Function

        ''' <summary>
        ''' Called from the options form through the delegate set in Startup: marks the add-in's
        ''' change cache and table data as removed from the workbook, then saves the table
        ''' definitions in it.
        ''' </summary>
        Friend Shared Sub CleanDataSheets(wb As Microsoft.Office.Interop.Excel.Workbook)
            If wb Is Nothing Then Exit Sub

            DbChangeCache.AddInRemoved(wb)
            DbListObjects.AddInRemoved(wb)
            DbListObjects.SaveInWorkbook(wb)
        End Sub

        ''' <summary>
        ''' Writes the elapsed time to the "SaveToDB_ElapsedMilliseconds" named cell on the active
        ''' sheet.
        ''' </summary>
        Friend Shared Sub ShowElapsedTime(elapsedMilliseconds As Long)
            DbNamedCells.UpdateNamedCell(DirectCast(Application.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet), "SaveToDB_ElapsedMilliseconds", elapsedMilliseconds)
        End Sub

    End Class

End Namespace
