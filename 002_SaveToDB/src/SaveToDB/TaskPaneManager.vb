Imports System.ComponentModel
Imports Galtario.Core
Imports Galtario.ExcelCore
Imports Microsoft.Office.Core
Imports SaveToDB.DbExcelEvents
Imports Excel = Microsoft.Office.Interop.Excel

Namespace SaveToDB
''' <summary>
''' The add-in's task panes. Each table has a pane whose TaskPaneControl stacks the parts that its
''' handlers and web images show; each workbook has a cell editor pane and a list editor pane
''' (<see cref="DbWorkbook.CommonTaskPanes"/>). The parts' places, sizes and grid columns are kept
''' in the workbook.
''' </summary>
Friend NotInheritable Class TaskPaneManager

    ''' <summary>
    ''' Every member is shared, so the private constructor keeps the class from being instanced.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>A table's pane and the sheet the table is on.</summary>
    Private NotInheritable Class TablePane
        ''' <summary>
        ''' The table's pane control; its CustomTaskPane property is the Office pane that
        ''' UpdatePaneVisible, SetPaneVisible and RemoveTablePane act on.
        ''' </summary>
        Friend ReadOnly Control As TaskPaneControl
        ''' <summary>
        ''' Not read-only because ListObjectRename changes it when it moves the entry to the table's
        ''' new key. The pane's VisibleChanged handler reads it when the event fires, so after a
        ''' rename it still closes the parts of the right table.
        ''' </summary>
        Friend ListObjectName As String
        ''' <summary>
        ''' Set from the table's sheet when the pane is made and updated by SheetRename;
        ''' SheetActivate compares it without regard to case to decide which panes may show.
        ''' </summary>
        Friend SheetName As String

        Friend Sub New(control As TaskPaneControl, listObjectName As String, sheetName As String)
            Me.Control = control
            Me.ListObjectName = listObjectName
            Me.SheetName = sheetName
        End Sub
    End Class

    ''' <summary>The table panes of each workbook that has panes, keyed by table name.</summary>
    Private Shared ReadOnly TablePanes As New Dictionary(Of DbWorkbook, Dictionary(Of String, TablePane))

    ''' <summary>True while the add-in itself shows or hides a pane, so only the user's changes are reported.</summary>
    Private Shared Changing As Boolean

    ''' <summary>Makes the panes: the add-in's own collection, handed on at start.</summary>
    Friend Shared Property CustomTaskPanes As Microsoft.Office.Tools.CustomTaskPaneCollection

#Region " Cell and list editors "

    ''' <summary>
    ''' The pane is made on first use and given its text before it is shown, and the change goes
    ''' through SetCommonPaneVisible, so the ribbon is not told about a change the add-in made
    ''' itself.
    ''' </summary>
    Friend Shared Sub ShowCellEditor(wb As DbWorkbook, text As String)
        GetCommonPaneControl(wb, DbWorkbook.CommonTaskPane.CellEditor).SetCellEditorText(text)
        SetCommonPaneVisible(wb, DbWorkbook.CommonTaskPane.CellEditor, True)
    End Sub

    ''' <summary>
    ''' Hiding goes through SetCommonPaneVisible as well, so the pane's VisibleChanged handler does
    ''' not report the change to the ribbon.
    ''' </summary>
    Friend Shared Sub HideCellEditor(wb As DbWorkbook)
        SetCommonPaneVisible(wb, DbWorkbook.CommonTaskPane.CellEditor, False)
    End Sub

    ''' <summary>
    ''' Same order as the cell editor: the list editor pane is fetched or made and filled with the
    ''' text, formula and values first, and only then made visible.
    ''' </summary>
    Friend Shared Sub ShowListEditor(wb As DbWorkbook, text As String, formula As String, values As BindingList(Of Object))
        GetCommonPaneControl(wb, DbWorkbook.CommonTaskPane.ListEditor).SetListEditorItem(text, formula, values)
        SetCommonPaneVisible(wb, DbWorkbook.CommonTaskPane.ListEditor, True)
    End Sub

    Friend Shared Sub HideListEditor(wb As DbWorkbook)
        SetCommonPaneVisible(wb, DbWorkbook.CommonTaskPane.ListEditor, False)
    End Sub

    ''' <summary>
    ''' A new pane takes the dock position of the options and, floating, the size its editor had.
    ''' Closing it by hand turns its option off on the ribbon.
    ''' </summary>
    Private Shared Function GetCommonPaneControl(wb As DbWorkbook, index As DbWorkbook.CommonTaskPane) As TaskPaneControl
        ' One pane per workbook and editor kind is kept in the workbook's CommonTaskPanes slot, so
        ' later calls reuse it and only the first call builds it.
        Dim pane As Microsoft.Office.Tools.CustomTaskPane = wb.CommonTaskPanes(index)
        If pane IsNot Nothing Then Return DirectCast(pane.Control, TaskPaneControl)

        ' Captured by the VisibleChanged handler below, which tells the ribbon which of the two
        ' options to turn on or off.
        Dim isCellEditor As Boolean = index = DbWorkbook.CommonTaskPane.CellEditor
        pane = AddPane(wb, LocalizationManager.GetString(If(isCellEditor, "Cell Editor", "List Editor")))
        ' The stored option is cast straight to the Office dock position enum, so its number has
        ' to match one of the enum's values.
        pane.DockPosition = CType(AppReg.DbRegistry.TaskPaneDockPosition, MsoCTPDockPosition)
        ' A saved size is applied only to a floating pane and only when both sides are positive;
        ' with width 300 and height 0, for example, Office's default size is kept.
        If pane.DockPosition = MsoCTPDockPosition.msoCTPDockPositionFloating Then
            Dim width As Integer = If(isCellEditor, AppReg.DbRegistry.CellEditorWidth, AppReg.DbRegistry.ListEditorWidth)
            Dim height As Integer = If(isCellEditor, AppReg.DbRegistry.CellEditorHeight, AppReg.DbRegistry.ListEditorHeight)
            If width > 0 AndAlso height > 0 Then
                pane.Width = width
                pane.Height = height
            End If
        End If
        ' Changing is true whenever the add-in shows or hides a common pane, so the handler
        ' reports only changes the user makes, such as closing the pane by hand.
        AddHandler pane.VisibleChanged,
            Sub(sender As Object, e As EventArgs)
                If Changing Then Return
                If isCellEditor Then
                    DbRibbonEvents.CellEditorVisibleChanged(pane.Visible)
                Else
                    DbRibbonEvents.ListEditorVisibleChanged(pane.Visible)
                End If
            End Sub
        ' Storing the pane in the slot is what makes the next call take the early return above
        ' instead of building a second pane.
        wb.CommonTaskPanes(index) = pane
        Return DirectCast(pane.Control, TaskPaneControl)
    End Function

    ''' <summary>
    ''' Changing is raised around the change so the pane's VisibleChanged handler returns early;
    ''' Finally clears it again even if setting the visibility throws.
    ''' </summary>
    Private Shared Sub SetCommonPaneVisible(wb As DbWorkbook, index As DbWorkbook.CommonTaskPane, visible As Boolean)
        Changing = True
        Try
            wb.TaskPaneVisible(index) = visible
        Finally
            Changing = False
        End Try
    End Sub

#End Region

#Region " Task parts "

    Friend Shared Sub AddTable(lo As Excel.ListObject, name As String, caption As String, data As DataTable, transpose As FormGrid.ShowDataMode)
        ' The lambda captures data and transpose; AddTaskPart supplies the table's pane control
        ' and the part's info when it calls it.
        AddTaskPart(lo, name, caption, Sub(control, info) control.AddTable(info, data, transpose))
    End Sub

    Friend Shared Sub AddPicture(lo As Excel.ListObject, name As String, caption As String, data As Byte())
        AddTaskPart(lo, name, caption, Sub(control, info) control.AddPicture(info, data))
    End Sub

    Friend Shared Sub AddText(lo As Excel.ListObject, name As String, caption As String, text As String)
        AddTaskPart(lo, name, caption, Sub(control, info) control.AddText(info, text))
    End Sub

    ''' <summary>The part of a table column that holds picture links is captioned with the column name.</summary>
    Friend Shared Sub AddWebImage(lo As Excel.ListObject, name As String, columnName As String, url As String)
        ' The URL is handed to the control's AddPicture overload, and the part is captioned with
        ' the column name rather than a caption of its own.
        AddTaskPart(lo, name, columnName, Sub(control, info) control.AddPicture(info, url))
    End Sub

    ''' <summary>A shown part is open again even if it was closed before.</summary>
    Private Shared Sub AddTaskPart(lo As Excel.ListObject, name As String, caption As String, add As Action(Of TaskPaneControl, TaskPartInfo))
        ' The add-in's workbook object is found through the worksheet that holds the table.
        Dim wb As DbWorkbook = DbApplication.GetDbWorkbook(ExcelFunctions.GetSheetWorkbook(lo.Parent))
        ' The saved parts are read first, so GetTaskPart finds a stored part with its grid columns
        ' instead of making a new one, and GetTablePane can place a new pane from the saved place
        ' and size.
        LoadTaskParts(wb)
        ' With create True a part that is not stored yet is added to the workbook's parts and
        ' returned.
        Dim info As TaskPartInfo = GetTaskPart(wb, lo.Name, name, True)
        info.Caption = caption
        info.Closed = False
        ' Marks the workbook so SaveTaskPanes stores the parts the next time it is saved.
        wb.HasTaskPaneChanges = True

        ' The table's pane is made on its first part; the part is added to the control before the
        ' pane's visibility is worked out from its visible parts.
        Dim entry As TablePane = GetTablePane(wb, lo)
        add(entry.Control, info)
        UpdatePaneVisible(entry)
    End Sub

    Friend Shared Sub ClearTaskParts(lo As Excel.ListObject, names As String())
        ClearTaskParts(DbApplication.GetDbWorkbook(ExcelFunctions.GetSheetWorkbook(lo.Parent)), lo.Name, names)
    End Sub

    Friend Shared Sub ClearTaskParts(ctx As ListObjectContext, names As String())
        ClearTaskParts(ctx.DbWorkbook, ctx.ListObjectName, names)
    End Sub

    ''' <summary>
    ''' With no pane for the table nothing is on screen to clear, so the loop is skipped; create is
    ''' False, so unknown names are passed over rather than added. The parts' infos stay in the
    ''' workbook.
    ''' </summary>
    Private Shared Sub ClearTaskParts(wb As DbWorkbook, listObjectName As String, names As String())
        Dim entry As TablePane = FindTablePane(wb, listObjectName)
        If entry Is Nothing Then Exit Sub
        For Each name As String In names
            Dim info As TaskPartInfo = GetTaskPart(wb, listObjectName, name, False)
            If info IsNot Nothing Then entry.Control.ClearTaskPart(info)
        Next
    End Sub

    ''' <summary>
    ''' A part that is not stored counts as open, so its handler still shows it.
    ''' </summary>
    Friend Shared Function IsTaskPartClosed(ctx As ListObjectContext, name As String) As Boolean
        LoadTaskParts(ctx.DbWorkbook)
        Dim info As TaskPartInfo = GetTaskPart(ctx.DbWorkbook, ctx.ListObjectName, name, False)
        Return info IsNot Nothing AndAlso info.Closed
    End Function

    ''' <summary>False for a table without parts, so its handlers still show theirs.</summary>
    Friend Shared Function AllPartsClosed(dlo As DbListObject) As Boolean
        LoadTaskParts(dlo.DbWorkbook)
        Dim parts As TaskPartInfo() = GetTableParts(dlo.DbWorkbook, dlo.Name)
        ' The length check matters: All returns True on an empty array, which would wrongly report
        ' a table with no parts as all closed.
        Return parts.Length > 0 AndAlso parts.All(Function(info) info.Closed)
    End Function

    ''' <summary>Opens the table's closed parts; its handlers show them again.</summary>
    Friend Shared Sub ResetListObjectTaskParts(ctx As ListObjectContext)
        ' Only the stored Closed flags change; nothing on the pane is shown here, so the parts
        ' appear again when their handlers next add them through AddTaskPart.
        LoadTaskParts(ctx.DbWorkbook)
        For Each info As TaskPartInfo In GetTableParts(ctx.DbWorkbook, ctx.ListObjectName)
            info.Closed = False
        Next
        ctx.DbWorkbook.HasTaskPaneChanges = True
    End Sub

    Friend Shared Sub CloseListObjectTaskParts(ctx As ListObjectContext)
        LoadTaskParts(ctx.DbWorkbook)
        CloseTaskParts(ctx.DbWorkbook, ctx.ListObjectName)
    End Sub

    ''' <summary>Marks the table's parts closed and hides them and the pane.</summary>
    Private Shared Sub CloseTaskParts(wb As DbWorkbook, listObjectName As String)
        ' Parts are marked closed even when the table has no pane, so the saved state still
        ' records them as closed.
        Dim entry As TablePane = FindTablePane(wb, listObjectName)
        For Each info As TaskPartInfo In GetTableParts(wb, listObjectName)
            info.Closed = True
            If entry IsNot Nothing Then entry.Control.CloseTaskPart(info)
        Next
        wb.HasTaskPaneChanges = True
        If entry IsNot Nothing Then UpdatePaneVisible(entry)
    End Sub

    ''' <summary>
    ''' When the last part of a pane is removed, the whole pane is dropped instead of leaving an
    ''' empty one.
    ''' </summary>
    Friend Shared Sub RemoveTaskPart(dlo As DbListObject, name As String)
        Dim wb As DbWorkbook = dlo.DbWorkbook
        LoadTaskParts(wb)
        Dim info As TaskPartInfo = GetTaskPart(wb, dlo.Name, name, False)
        If info Is Nothing Then Exit Sub
        ' The part is taken out of the workbook's parts first, so it is gone from the saved state
        ' whether or not a pane exists.
        wb.TaskParts.Remove(info.ID)
        wb.HasTaskPaneChanges = True

        Dim entry As TablePane = FindTablePane(wb, dlo.Name)
        If entry Is Nothing Then Exit Sub
        entry.Control.RemoveTaskPart(info)
        If entry.Control.TaskPartCount = 0 Then
            RemoveTablePane(wb, entry)
        Else
            UpdatePaneVisible(entry)
        End If
    End Sub

    ''' <summary>Drops the table's parts and its pane.</summary>
    Friend Shared Sub RemoveListObject(wb As Excel.Workbook, listObjectName As String)
        ' HasTaskPaneChanges is set inside the loop, so the workbook is marked for saving only
        ' when at least one part was removed.
        Dim dbwb As DbWorkbook = DbApplication.GetDbWorkbook(wb)
        LoadTaskParts(dbwb)
        ' GetTableParts returns an array copy, so removing entries from the parts dictionary
        ' inside this loop does not disturb the enumeration.
        For Each info As TaskPartInfo In GetTableParts(dbwb, listObjectName)
            dbwb.TaskParts.Remove(info.ID)
            dbwb.HasTaskPaneChanges = True
        Next
        Dim entry As TablePane = FindTablePane(dbwb, listObjectName)
        If entry IsNot Nothing Then RemoveTablePane(dbwb, entry)
    End Sub

    ''' <summary>Moves the table's parts and pane to its new name; the pane keeps its title.</summary>
    Friend Shared Sub ListObjectRename(lo As Excel.ListObject, oldName As String)
        Dim wb As DbWorkbook = DbApplication.GetDbWorkbook(ExcelFunctions.GetSheetWorkbook(lo.Parent))
        Dim newName As String = lo.Name
        LoadTaskParts(wb)

        ' The pane entry is removed under the old key, renamed, then stored under the new one; the
        ' Office pane's title is left as it was.
        Dim entry As TablePane = FindTablePane(wb, oldName)
        If entry IsNot Nothing Then
            TablePanes(wb).Remove(oldName)
            entry.ListObjectName = newName
            TablePanes(wb)(newName) = entry
        End If

        ' The array is taken before any key changes. Each part is removed under its old ID and
        ' stored again under info.ID read after the table name changes, so its key matches the new
        ' name.
        For Each info As TaskPartInfo In GetTableParts(wb, oldName)
            Dim oldID As String = info.ID
            wb.TaskParts.Remove(oldID)
            info.ListObjectName = newName
            wb.TaskParts(info.ID) = info
            ' The control gets both IDs so it can move its own record of the part to the new one.
            If entry IsNot Nothing Then entry.Control.ListObjectRename(info.ID, oldID)
            wb.HasTaskPaneChanges = True
        Next
    End Sub

    ''' <summary>The part is made on first use.</summary>
    Private Shared Function GetTaskPart(wb As DbWorkbook, listObjectName As String, name As String, create As Boolean) As TaskPartInfo
        ' A probe info is built only to compute the dictionary key from the table and part names;
        ' it is stored only when nothing is found and create is True.
        Dim info As New TaskPartInfo With {.ListObjectName = listObjectName, .Name = name}
        Dim found As TaskPartInfo = Nothing
        If wb.TaskParts.TryGetValue(info.ID, found) Then Return found
        If Not create Then Return Nothing
        wb.TaskParts.Add(info.ID, info)
        Return info
    End Function

    Private Shared Function GetTableParts(wb As DbWorkbook, listObjectName As String) As TaskPartInfo()
        ' A linear scan over all of the workbook's parts, compared without regard to case in the
        ' current culture, the same comparer the pane dictionaries use.
        Return wb.TaskParts.Values.Where(Function(info) String.Equals(info.ListObjectName, listObjectName, StringComparison.CurrentCultureIgnoreCase)).ToArray()
    End Function

#End Region

#Region " Table panes "

    Private Shared Function AddPane(wb As DbWorkbook, title As String) As Microsoft.Office.Tools.CustomTaskPane
        ' The control gets the Excel application and the add-in's workbook before the pane is
        ' made.
        Dim control As New TaskPaneControl With {.Application = wb.Workbook.Application, .DbWorkbook = wb}
        ' CustomTaskPanes must have been set at start, or this call fails on Nothing.
        Dim pane As Microsoft.Office.Tools.CustomTaskPane = CustomTaskPanes.Add(control, title)
        ' The back-reference lets later code reach the Office pane through the control alone, as
        ' TablePane keeps only the control.
        control.CustomTaskPane = pane
        ' The workbook's pane dictionary is made here even for the cell and list editor panes, so
        ' WorkbookClose finds the workbook among TablePanes keys and removes its common panes too.
        If Not TablePanes.ContainsKey(wb) Then TablePanes.Add(wb, New Dictionary(Of String, TablePane)(StringComparer.CurrentCultureIgnoreCase))
        Return pane
    End Function

    ''' <summary>
    ''' Returns Nothing when the workbook has no panes at all or the table has no pane.
    ''' </summary>
    Private Shared Function FindTablePane(wb As DbWorkbook, listObjectName As String) As TablePane
        Dim panes As Dictionary(Of String, TablePane) = Nothing
        Dim entry As TablePane = Nothing
        If TablePanes.TryGetValue(wb, panes) Then panes.TryGetValue(listObjectName, entry)
        Return entry
    End Function

    ''' <summary>
    ''' A new pane takes the place and size saved with the table's parts, else the dock position of
    ''' the options. Closing it by hand closes the table's parts and turns its task panes off.
    ''' </summary>
    Private Shared Function GetTablePane(wb As DbWorkbook, lo As Excel.ListObject) As TablePane
        Dim entry As TablePane = FindTablePane(wb, lo.Name)
        If entry IsNot Nothing Then Return entry

        Dim pane As Microsoft.Office.Tools.CustomTaskPane = AddPane(wb, lo.Name)
        ' The place and size come from the first of the table's parts that has Loaded set; a table
        ' with no such part uses the options.
        Dim saved As TaskPartInfo = GetTableParts(wb, lo.Name).FirstOrDefault(Function(info) info.Loaded)
        If saved Is Nothing Then
            pane.DockPosition = CType(AppReg.DbRegistry.TaskPaneDockPosition, MsoCTPDockPosition)
        Else
            pane.DockPosition = saved.DockPosition
            ' Floating uses the saved width and height, both positive; left or right uses the
            ' docked width; any other position, top or bottom, uses the docked height. A part
            ' saved on the right with DockedWidth 250 gives a pane 250 wide.
            Select Case saved.DockPosition
                Case MsoCTPDockPosition.msoCTPDockPositionFloating
                    If saved.Width > 0 AndAlso saved.Height > 0 Then
                        pane.Width = saved.Width
                        pane.Height = saved.Height
                    End If
                Case MsoCTPDockPosition.msoCTPDockPositionLeft, MsoCTPDockPosition.msoCTPDockPositionRight
                    If saved.DockedWidth > 0 Then pane.Width = saved.DockedWidth
                Case Else
                    If saved.DockedHeight > 0 Then pane.Height = saved.DockedHeight
            End Select
        End If

        ' The sheet name is taken now; after that only SheetRename changes it.
        entry = New TablePane(DirectCast(pane.Control, TaskPaneControl), lo.Name, CType(lo.Parent, Excel.Worksheet).Name)
        ' A dock change by the user is handed to the control and marks the workbook for saving, so
        ' the new place is kept.
        AddHandler pane.DockPositionChanged,
            Sub(sender As Object, e As EventArgs)
                entry.Control.ResetDockPosition(pane.DockPosition)
                wb.HasTaskPaneChanges = True
            End Sub
        AddHandler pane.VisibleChanged,
            Sub(sender As Object, e As EventArgs)
                ' Hides made by the add-in are skipped through Changing, and showing the pane is
                ' ignored; only a user's close goes on.
                If Changing OrElse pane.Visible Then Return
                ' The table is looked up by its current name, and its ShowTaskPanes is turned off
                ' only if it is still found.
                CloseTaskParts(wb, entry.ListObjectName)
                Dim dlo As DbListObject = DbListObjects.GetDbListObjectByName(wb.Workbook, entry.ListObjectName)
                If dlo IsNot Nothing Then dlo.ShowTaskPanes = False
                DbRibbonUpdate.UpdateShowTaskPanes(False)
            End Sub
        ' FindTablePane returned Nothing above, so the key is not there yet and Add does not
        ' collide.
        TablePanes(wb).Add(lo.Name, entry)
        Return entry
    End Function

    ''' <summary>A pane shows while it has a part to show.</summary>
    Private Shared Sub UpdatePaneVisible(entry As TablePane)
        ' The pane shows only while at least one of its parts is visible, so closing every part
        ' also hides the pane.
        SetPaneVisible(entry.Control.CustomTaskPane, entry.Control.VisibleTaskPartCount > 0)
    End Sub

    Private Shared Sub SetPaneVisible(pane As Microsoft.Office.Tools.CustomTaskPane, visible As Boolean)
        ' When the pane already has the wanted visibility nothing is set, so no VisibleChanged
        ' event is raised.
        If pane.Visible = visible Then Exit Sub
        Changing = True
        Try
            pane.Visible = visible
        Finally
            Changing = False
        End Try
    End Sub

    ''' <summary>
    ''' The entry is dropped from the map and the pane from the add-in's collection; the workbook's
    ''' dictionary stays, even when it is now empty.
    ''' </summary>
    Private Shared Sub RemoveTablePane(wb As DbWorkbook, entry As TablePane)
        TablePanes(wb).Remove(entry.ListObjectName)
        CustomTaskPanes.Remove(entry.Control.CustomTaskPane)
    End Sub

#End Region

#Region " Sheets and workbooks "

    ''' <summary>Shows the panes of the tables on the sheet and hides the workbook's others.</summary>
    Friend Shared Sub SheetActivate(sh As Object, wb As DbWorkbook)
        ' A workbook that has no panes yet has nothing to show or hide.
        Dim panes As Dictionary(Of String, TablePane) = Nothing
        If Not TablePanes.TryGetValue(wb, panes) Then Exit Sub
        Dim sheetName As String = ExcelFunctions.GetSheetName(sh)
        ' Panes of tables on the activated sheet show only if they have visible parts; every other
        ' pane of the workbook is hidden.
        For Each entry As TablePane In panes.Values
            If String.Equals(entry.SheetName, sheetName, StringComparison.CurrentCultureIgnoreCase) Then
                UpdatePaneVisible(entry)
            Else
                SetPaneVisible(entry.Control.CustomTaskPane, False)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Only the recorded sheet names change, so later sheet activations still match; no pane is
    ''' shown or hidden.
    ''' </summary>
    Friend Shared Sub SheetRename(wb As DbWorkbook, oldName As String, newName As String)
        Dim panes As Dictionary(Of String, TablePane) = Nothing
        If Not TablePanes.TryGetValue(wb, panes) Then Exit Sub
        For Each entry As TablePane In panes.Values
            If String.Equals(entry.SheetName, oldName, StringComparison.CurrentCultureIgnoreCase) Then entry.SheetName = newName
        Next
    End Sub

    ''' <summary>Hides the workbook's table panes; activating it shows them again.</summary>
    Friend Shared Sub WorkbookDeactivate(wb As Excel.Workbook)
        Dim panes As Dictionary(Of String, TablePane) = Nothing
        ' A workbook without table panes is skipped; the hides go through SetPaneVisible, so the
        ' close handlers do not treat them as the user's.
        If Not TablePanes.TryGetValue(DbApplication.GetDbWorkbook(wb), panes) Then Exit Sub
        For Each entry As TablePane In panes.Values
            SetPaneVisible(entry.Control.CustomTaskPane, False)
        Next
    End Sub

    ''' <summary>
    ''' Removes the panes of the closed workbook. It is gone already, so its panes are found as
    ''' those of workbooks no longer open.
    ''' </summary>
    Friend Shared Sub WorkbookClose(app As Excel.Application, workbookName As String)
        ' The open workbooks are gathered first, so each tracked workbook can be checked by
        ' reference against them.
        Dim openWorkbooks As New List(Of Excel.Workbook)
        For Each wb As Excel.Workbook In app.Workbooks
            openWorkbooks.Add(wb)
        Next
        ' The keys are copied because TablePanes.Remove runs inside the loop.
        For Each dbwb As DbWorkbook In TablePanes.Keys.ToArray()
            If openWorkbooks.Any(Function(wb) wb Is dbwb.Workbook) Then Continue For
            For Each entry As TablePane In TablePanes(dbwb).Values
                CustomTaskPanes.Remove(entry.Control.CustomTaskPane)
            Next
            ' The cell and list editor panes are removed as well and their slots cleared.
            For i As Integer = 0 To dbwb.CommonTaskPanes.Length - 1
                If dbwb.CommonTaskPanes(i) IsNot Nothing Then CustomTaskPanes.Remove(dbwb.CommonTaskPanes(i))
                dbwb.CommonTaskPanes(i) = Nothing
            Next
            TablePanes.Remove(dbwb)
        Next
    End Sub

#End Region

#Region " Saving "

    ''' <summary>
    ''' Reads the workbook's saved parts and their grid columns once.
    ''' </summary>
    Private Shared Sub LoadTaskParts(wb As DbWorkbook)
        ' The flag is set before reading, so each later call returns at once.
        If wb.TaskPanesLoaded Then Exit Sub
        wb.TaskPanesLoaded = True
        DbSaver.LoadTaskParts(wb.Workbook, wb.TaskParts)

        Dim columns As New List(Of DataGridViewColumnInfo)
        DbSaver.LoadTableColumns(wb.Workbook, columns)
        Dim info As TaskPartInfo = Nothing
        For Each column As DataGridViewColumnInfo In columns
            ' Columns are matched to their parts through column.ID; a column whose part is not
            ' stored is dropped.
            If wb.TaskParts.TryGetValue(column.ID, info) Then info.Columns.Add(column)
        Next
    End Sub

    ''' <summary>
    ''' Before the workbook is saved: stores its parts and their grid columns if any changed since
    ''' they were loaded or last saved.
    ''' </summary>
    Friend Shared Sub SaveTaskPanes(wb As Excel.Workbook)
        Dim dbwb As DbWorkbook = DbApplication.GetDbWorkbook(wb)
        ' Parts never loaded were never changed in memory, so the workbook's stored parts are left
        ' as they are.
        If Not dbwb.TaskPanesLoaded Then Exit Sub

        ' Each pane's control updates its parts' info first, so the change check below sees the
        ' pane's current state.
        For Each info As TaskPartInfo In dbwb.TaskParts.Values
            Dim entry As TablePane = FindTablePane(dbwb, info.ListObjectName)
            If entry IsNot Nothing Then entry.Control.UpdateTaskPartInfo(info)
        Next
        ' Saving happens when the workbook was marked or when any part reports changes of its own.
        If Not dbwb.HasTaskPaneChanges AndAlso Not dbwb.TaskParts.Values.Any(Function(info) info.HasChanges) Then Exit Sub

        DbSaver.SaveTaskParts(wb, dbwb.TaskParts)
        Dim columns As New List(Of DataGridViewColumnInfo)
        For Each info As TaskPartInfo In dbwb.TaskParts.Values
            For Each column As DataGridViewColumnInfo In info.Columns
                ' Each column is stamped with its part's table and name before saving, so on
                ' loading LoadTaskParts can match it to its part by ID.
                column.ListObjectName = info.ListObjectName
                column.Name = info.Name
                columns.Add(column)
            Next
        Next
        DbSaver.SaveTableColumns(wb, columns)
        ' Cleared only after both parts and columns are stored, so a later save skips the work
        ' until something changes again.
        dbwb.HasTaskPaneChanges = False
    End Sub

#End Region

End Class
End Namespace
