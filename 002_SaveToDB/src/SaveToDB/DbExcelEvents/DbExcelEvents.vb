' Passes Excel workbook, sheet, window, double-click and right-click events on to DbApp, and
' refreshes the SaveToDB ribbon when DbApp reports a change. Startup stores the ribbon and the
' Excel.Application and then attaches every handler. Shutdown detaches them all and clears both
' shared fields. Double-click and right-click come straight from the Application object; all other
' events come from the shared ExcelEvents source. SheetChange does most of the work: it sorts the
' changed range into whole row, whole column, sheet without tables, cell outside a table, whole
' table or cells inside a table, and calls a different DbApp method for each.
Imports SaveToDB.DbExternalEvents
Imports SaveToDB.ExcelApp
Imports TableViews.DvExcelEvents
Imports Excel = Microsoft.Office.Interop.Excel
Imports Galtario.ExcelEvents

Namespace SaveToDB.DbExcelEvents
''' <summary>
''' Holds only shared members; all state lives in the two shared fields, which Startup sets and
''' Shutdown clears.
''' </summary>
Friend NotInheritable Class DbExcelEvents

    ''' <summary>
    ''' Set by Startup and read by SheetChange, which gates some ribbon refreshes on whether the
    ''' load buttons are enabled.
    ''' </summary>
    Private Shared MyRibbon As RibbonSaveToDB = Nothing

    ''' <summary>
    ''' The private constructor stops instances from being created, because the class is used only
    ''' through its shared members.
    ''' </summary>
    Private Sub New()
    End Sub

#Region " Implementation of DbEvents "

    ''' <summary>
    ''' Cancel is ByRef, so DbApp.DoubleClick can set it to suppress Excel's default double-click
    ''' action, such as entering cell edit mode.
    ''' </summary>
    Private Shared Sub Application_SheetBeforeDoubleClick( _
            ByVal Sh As Object, _
            ByVal Target As Excel.Range, _
            ByRef Cancel As Boolean)
        ' DoubleClick on a table cell invokes SaveToDB
        If Cancel Then Exit Sub
        ' Only a True result, meaning DbApp acted on the cell, refreshes the ribbon; False leaves
        ' it unchanged.
        Select Case DbApp.DoubleClick(Target, Cancel)
            Case True
                DbRibbonUpdate.UpdateRibbon()
            Case False
            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' DbApp.RightClick takes this method as a callback, so the context menu items DbApp creates
    ''' report their clicks here.
    ''' </summary>
    Private Shared Sub ContextMenuButton_Click( _
            ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, _
            ByRef CancelDefault As Boolean)
        Select Case DbApp.ContextMenuClick(Ctrl, CancelDefault)
            Case True
                DbRibbonUpdate.UpdateRibbon()
            Case False
            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' True means the selection moved to a different context, so both the SaveToDB and DvExcel
    ''' ribbons are fully rebuilt; False gives a lighter update for the new sheet and target.
    ''' </summary>
    Private Shared Sub ExcelEvent_SheetSelectionChange(sender As Object, e As SheetSelectionChangeEventArgs)
        Select Case DbApp.SheetSelectionChange(e.Target)
            Case True
                DbRibbonUpdate.UpdateRibbon()
                DvRibbonUpdate.UpdateRibbon()
            Case False
                DbRibbonUpdate.UpdateRibbonOnSelectionChange(e.Worksheet, e.Target)
            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' The ribbon is refreshed only when DbApp reports that the updated pivot table matters to it.
    ''' </summary>
    Private Shared Sub ExcelEvent_SheetPivotTableUpdate(sender As Object, e As SheetPivotTableUpdateEventArgs)
        If DbApp.SheetPivotTableUpdate(e.Sh, e.Target) = True Then
            DbRibbonUpdate.UpdateRibbon()
        End If
    End Sub

    ''' <summary>
    ''' Checks are ordered from widest to narrowest, and each branch exits, so at most one DbApp
    ''' path runs per change.
    ''' </summary>
    Private Shared Sub ExcelEvent_SheetChange(sender As Object, e As SheetChangeEventArgs)
        Dim changedRange As Excel.Range = e.Target
        ' Excel can raise the event without a target range; that case is ignored.
        If changedRange Is Nothing Then
            Exit Sub
        End If
        Dim sh As Excel.Worksheet
        Dim lo As Excel.ListObject
        ' A COMException while reading the range's ListObject ends handling silently, leaving the
        ' change unprocessed.
        Try
            sh = DirectCast(e.Sh, Excel.Worksheet)
            lo = changedRange.ListObject
        Catch exc As System.Runtime.InteropServices.COMException
            Exit Sub
        End Try
        ' Check if a row or column has been added or deleted
        If changedRange.Columns.Count = sh.Columns.Count Then ' a row has been added or deleted
            If DbApp.SheetChangeRowAddDelete(changedRange, True) Then
                DbRibbonUpdate.UpdateRibbon(sh)
            End If
            Exit Sub
        End If
        ' A whole-column insert or delete reports the full sheet height, for example 1048576 rows,
        ' so the list of tables is rechecked.
        If changedRange.Rows.Count = sh.Rows.Count Then ' a column has been added to or deleted from the sheet
            If DbApp.CheckListObjectListChanges(sh) Then
                DbRibbonUpdate.UpdateRibbon(sh)
            End If
            Exit Sub
        End If
        ' With no tables on the sheet, the change may still belong to a pivot table. Otherwise,
        ' while the Load button is enabled, the table list is rechecked and the ribbon is
        ' refreshed whatever the check returns.
        If sh.ListObjects.Count = 0 Then ' None of the sheet ListObjects are in scope for the change
            If DbApp.SheetChangePivotTable(sh, changedRange) = False Then
                ' Not a Pivot table, thus unrelated to the app workbook
                ' Check if the listobjects have changed anyway
                If MyRibbon.ButtonDbLoad.Enabled Then
                    DbApp.CheckListObjectListChanges(sh)
                    DbRibbonUpdate.UpdateRibbon(sh)
                End If
            End If
            Exit Sub
        End If
        ' The sheet has tables, but this range lies outside all of them. DbApp reports True when
        ' the range had held a table header row, which calls for a refresh.
        If lo Is Nothing Then ' changedRange is not part of a ListObject (has just been emptied)
            If DbApp.SheetChangeNonListObjectCell(changedRange) = True Then ' Then had contained a table header row
                DbRibbonUpdate.UpdateRibbon(sh)
            End If
            Exit Sub
        End If
        Dim loRange As Excel.Range = lo.Range
        ' A change covering exactly the table's full range refreshes the ribbon only if the Load
        ' Table button is currently disabled.
        If loRange.Address() = changedRange.Address Then ' none of the cells in the ListObject have changed
            If Not MyRibbon.ButtonDbLoadTable.Enabled Then
                DbRibbonUpdate.UpdateRibbon(sh)
            End If
            Exit Sub
        ElseIf CType(loRange.Cells.Item(1, 1), Excel.Range).Address() <> changedRange.Address Then
            ' a multiple of cells changed, but not including the ListObject Header
            If changedRange.Row <> loRange.Row Then ' no cell in the first row has been changed
                ' Example: a table at A1:C10 autofilled with A11:C15 reports a 3-column range that
                ' does not start in row 1, so it goes down the row-add path with False.
                If changedRange.Columns.Count = loRange.Columns.Count Then
                    ' changedRange covers all the columns of the ListObject and the first row has not changed, 
                    ' thus it is the autofill function that enlarged the ListObject and filled the data in one operation
                    DbApp.SheetChangeRowAddDelete(changedRange, False)
                    Exit Sub
                End If
                ' DataBodyRange is Nothing when the table has no data rows, so the formula test is
                ' skipped.
                If lo.DataBodyRange IsNot Nothing Then
                    Try
                        ' Range.HasFormula returns Null for a mix of formula and constant cells,
                        ' and CBool then throws InvalidCastException. That exception is caught so
                        ' that the totals-row check below still runs.
                        If CBool(changedRange.HasFormula) = True AndAlso _
                                changedRange.Rows.Count >= lo.DataBodyRange.Rows.Count Then
                            ' Selection of cells changed enclosed the Tables Data Body Range
                            ' Ignore Change as it defines it as a Data Table 
                            Exit Sub
                        End If
                    Catch ex As InvalidCastException
                    End Try
                End If
                ' OrElse keeps TotalsRowRange from being read when totals are hidden; that
                ' property is Nothing in that case.
                If lo.ShowTotals = False OrElse lo.TotalsRowRange.Row <> changedRange.Row Then
                    'Ignore if the change only affects the Totals Row
                    DbApp.SheetChangeListObjectCells(lo, changedRange)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' DbApp receives every deleted sheet name from the event together with the workbook.
    ''' </summary>
    Private Shared Sub ExcelEvent_SheetDelete(sender As Object, e As SheetDeleteEventArgs)
        DbApp.SheetDelete(e.Workbook, e.DeletedSheetNames())
    End Sub

    ''' <summary>
    ''' DbApp receives both the old and the new sheet name.
    ''' </summary>
    Private Shared Sub ExcelEvent_SheetRename(sender As Object, e As SheetRenameEventArgs)
        DbApp.SheetRename(e.Workbook, e.SourceSheetName, e.NewSheetName)
    End Sub

    ''' <summary>
    ''' A copy within one workbook passes only the new sheet names.
    ''' </summary>
    Private Shared Sub ExcelEvent_SheetCopy(sender As Object, e As SheetCopyEventArgs)
        DbApp.SheetCopy(e.Workbook, e.NewSheetNames())
    End Sub

    ''' <summary>
    ''' A copy between workbooks also passes the source workbook.
    ''' </summary>
    Private Shared Sub ExcelEvent_SheetCrossCopy(sender As Object, e As SheetCrossCopyEventArgs)
        DbApp.SheetCrossCopy(e.Workbook, e.NewSheetNames(), e.SourceWorkbook)
    End Sub

    ''' <summary>
    ''' A move between workbooks passes the source workbook name and the source sheet names
    ''' alongside the new names.
    ''' </summary>
    Private Shared Sub ExcelEvent_SheetCrossMove(sender As Object, e As SheetCrossMoveEventArgs)
        DbApp.SheetCrossMove(e.Workbook, e.NewSheetNames(), e.SourceWorkbookName, e.SourceSheetNames())
    End Sub

    ''' <summary>
    ''' DbApp records the newly active sheet before the ribbon is rebuilt, so the ribbon reflects
    ''' that sheet.
    ''' </summary>
    Private Shared Sub ExcelEvent_SheetActivate(sender As Object, e As SheetActivateEventArgs)
        DbApp.SheetActivate(e.Sh)
        DbRibbonUpdate.UpdateRibbon()
    End Sub

    ''' <summary>
    ''' Only DbApp is told; the following activate event refreshes the ribbon.
    ''' </summary>
    Private Shared Sub ExcelEvent_SheetDeactivate(sender As Object, e As SheetDeactivateEventArgs)
        DbApp.SheetDeactivate(e.Sh)
    End Sub

    ''' <summary>
    ''' Switching windows can change the active workbook and sheet, so the ribbon is rebuilt.
    ''' </summary>
    Private Shared Sub ExcelEvent_WindowActivate(sender As Object, e As WindowActivateEventArgs)
        DbRibbonUpdate.UpdateRibbon()
    End Sub

    ''' <summary>
    ''' DbApp receives both the workbook and the resized window.
    ''' </summary>
    Private Shared Sub ExcelEvent_WindowResize(sender As Object, e As WindowResizeEventArgs)
        DbApp.WindowResize(e.Wb, e.Wn)
    End Sub

    ''' <summary>
    ''' Registered and removed like the others but does nothing.
    ''' </summary>
    Private Shared Sub ExcelEvent_WindowDeactivate(sender As Object, e As WindowDeactivateEventArgs)
    End Sub

    ''' <summary>
    ''' DbApp is told about the newly opened workbook.
    ''' </summary>
    Private Shared Sub ExcelEvent_WorkbookOpen(sender As Object, e As WorkbookOpenEventArgs)
        DbApp.WorkbookOpen(e.Wb)
    End Sub

    ''' <summary>
    ''' DbApp is told about the newly created workbook.
    ''' </summary>
    Private Shared Sub ExcelEvent_WorkbookNew(sender As Object, e As WorkbookNewEventArgs)
        DbApp.WorkbookNew(e.Wb)
    End Sub

    ''' <summary>
    ''' Only the name is passed, so DbApp must not need the closed workbook object.
    ''' </summary>
    Private Shared Sub ExcelEvent_WorkbookClose(sender As Object, e As WorkbookCloseEventArgs)
        DbApp.WorkbookClose(e.Name)
    End Sub

    ''' <summary>
    ''' DbApp receives the renamed workbook together with its old name.
    ''' </summary>
    Private Shared Sub ExcelEvent_WorkbookRename(sender As Object, e As WorkbookRenameEventArgs)
        DbApp.WorkbookRename(e.Wb, e.OldName)
    End Sub

    ''' <summary>
    ''' DbApp gets a chance to act on the workbook before Excel writes it.
    ''' </summary>
    Private Shared Sub ExcelEvent_WorkbookBeforeSave(sender As Object, e As WorkbookBeforeSaveEventArgs)
        DbApp.WorkbookBeforeSave(e.Wb)
    End Sub

    ''' <summary>
    ''' The event's Cancel flag is passed to DbApp together with the closing workbook.
    ''' </summary>
    Private Shared Sub ExcelEvent_WorkbookBeforeClose(sender As Object, e As WorkbookBeforeCloseEventArgs)
        DbApp.WorkbookBeforeClose(e.Wb, e.Cancel)
    End Sub

    ''' <summary>
    ''' DbApp handles the workbook first, then the ribbon is put into its deactivated state.
    ''' </summary>
    Private Shared Sub ExcelEvent_WorkbookDeactivate(sender As Object, e As WorkbookDeactivateEventArgs)
        DbApp.WorkbookDeactivate(e.Wb)
        DbRibbonUpdate.DeactivateRibbon()
    End Sub

    ''' <summary>
    ''' Mirrors deactivation: DbApp records the workbook first, then the ribbon is rebuilt for it.
    ''' </summary>
    Private Shared Sub ExcelEvent_WorkbookActivate(sender As Object, e As WorkbookActivateEventArgs)
        DbApp.WorkbookActivate(e.Wb)
        DbRibbonUpdate.UpdateRibbon()
    End Sub

    ''' <summary>
    ''' Empty handler, attached in Startup and detached in Shutdown.
    ''' </summary>
    Private Shared Sub ExcelEvent_WorkbookPivotTableOpenConnection(
            sender As Object, e As WorkbookPivotTableOpenConnectionEventArgs)
    End Sub

    ''' <summary>
    ''' Empty handler, paired with the open-connection one above.
    ''' </summary>
    Private Shared Sub ExcelEvent_WorkbookPivotTableCloseConnection(
            sender As Object, e As WorkbookPivotTableCloseConnectionEventArgs)
    End Sub

#End Region

    ''' <summary>
    ''' Attaches the handlers to the application's double-click and right-click event and to the
    ''' ExcelEvents events, and keeps the ribbon they update.
    ''' </summary>
    Friend Shared Sub Startup(ByVal ribbon As RibbonSaveToDB, ByVal app As Excel.Application)
        ' Both fields are set before any handler is attached, so SheetChange finds MyRibbon set
        ' and Shutdown can later detach from the same Application object.
        MyRibbon = ribbon
        _Application = app
        ' Double-click and right-click are taken from the Application itself because they carry a
        ' ByRef Cancel that lets DbApp suppress Excel's default action.
        AddHandler app.SheetBeforeDoubleClick, AddressOf Application_SheetBeforeDoubleClick
        AddHandler app.SheetBeforeRightClick, AddressOf Application_SheetBeforeRightClick
        ' The remaining events come from the shared ExcelEvents source.
        AddHandler ExcelEvents.SheetSelectionChange, AddressOf ExcelEvent_SheetSelectionChange
        AddHandler ExcelEvents.SheetPivotTableUpdate, AddressOf ExcelEvent_SheetPivotTableUpdate
        AddHandler ExcelEvents.SheetChange, AddressOf ExcelEvent_SheetChange
        AddHandler ExcelEvents.SheetDelete, AddressOf ExcelEvent_SheetDelete
        AddHandler ExcelEvents.SheetRename, AddressOf ExcelEvent_SheetRename
        AddHandler ExcelEvents.SheetCopy, AddressOf ExcelEvent_SheetCopy
        AddHandler ExcelEvents.SheetCrossCopy, AddressOf ExcelEvent_SheetCrossCopy
        AddHandler ExcelEvents.SheetCrossMove, AddressOf ExcelEvent_SheetCrossMove
        AddHandler ExcelEvents.SheetActivate, AddressOf ExcelEvent_SheetActivate
        AddHandler ExcelEvents.SheetDeactivate, AddressOf ExcelEvent_SheetDeactivate
        AddHandler ExcelEvents.WindowActivate, AddressOf ExcelEvent_WindowActivate
        AddHandler ExcelEvents.WindowResize, AddressOf ExcelEvent_WindowResize
        AddHandler ExcelEvents.WindowDeactivate, AddressOf ExcelEvent_WindowDeactivate
        AddHandler ExcelEvents.WorkbookOpen, AddressOf ExcelEvent_WorkbookOpen
        AddHandler ExcelEvents.WorkbookNew, AddressOf ExcelEvent_WorkbookNew
        AddHandler ExcelEvents.WorkbookClose, AddressOf ExcelEvent_WorkbookClose
        AddHandler ExcelEvents.WorkbookRename, AddressOf ExcelEvent_WorkbookRename
        AddHandler ExcelEvents.WorkbookBeforeSave, AddressOf ExcelEvent_WorkbookBeforeSave
        AddHandler ExcelEvents.WorkbookBeforeClose, AddressOf ExcelEvent_WorkbookBeforeClose
        AddHandler ExcelEvents.WorkbookDeactivate, AddressOf ExcelEvent_WorkbookDeactivate
        AddHandler ExcelEvents.WorkbookActivate, AddressOf ExcelEvent_WorkbookActivate
        AddHandler ExcelEvents.WorkbookPivotTableOpenConnection, AddressOf ExcelEvent_WorkbookPivotTableOpenConnection
        AddHandler ExcelEvents.WorkbookPivotTableCloseConnection, AddressOf ExcelEvent_WorkbookPivotTableCloseConnection
    End Sub

    ''' <summary>
    ''' RemoveHandler for a delegate that was never added does nothing, so calling Shutdown twice or
    ''' without Startup does no harm.
    ''' </summary>
    Friend Shared Sub Shutdown()
        ' The guard skips the Application handlers when Startup never ran or Shutdown already
        ' cleared the field.
        If _Application IsNot Nothing Then
            RemoveHandler _Application.SheetBeforeDoubleClick, AddressOf Application_SheetBeforeDoubleClick
            RemoveHandler _Application.SheetBeforeRightClick, AddressOf Application_SheetBeforeRightClick
        End If
        RemoveHandler ExcelEvents.SheetSelectionChange, AddressOf ExcelEvent_SheetSelectionChange
        RemoveHandler ExcelEvents.SheetPivotTableUpdate, AddressOf ExcelEvent_SheetPivotTableUpdate
        RemoveHandler ExcelEvents.SheetChange, AddressOf ExcelEvent_SheetChange
        RemoveHandler ExcelEvents.SheetDelete, AddressOf ExcelEvent_SheetDelete
        RemoveHandler ExcelEvents.SheetRename, AddressOf ExcelEvent_SheetRename
        RemoveHandler ExcelEvents.SheetCopy, AddressOf ExcelEvent_SheetCopy
        RemoveHandler ExcelEvents.SheetCrossCopy, AddressOf ExcelEvent_SheetCrossCopy
        RemoveHandler ExcelEvents.SheetCrossMove, AddressOf ExcelEvent_SheetCrossMove
        RemoveHandler ExcelEvents.SheetActivate, AddressOf ExcelEvent_SheetActivate
        RemoveHandler ExcelEvents.SheetDeactivate, AddressOf ExcelEvent_SheetDeactivate
        RemoveHandler ExcelEvents.WindowActivate, AddressOf ExcelEvent_WindowActivate
        RemoveHandler ExcelEvents.WindowResize, AddressOf ExcelEvent_WindowResize
        RemoveHandler ExcelEvents.WindowDeactivate, AddressOf ExcelEvent_WindowDeactivate
        RemoveHandler ExcelEvents.WorkbookOpen, AddressOf ExcelEvent_WorkbookOpen
        RemoveHandler ExcelEvents.WorkbookNew, AddressOf ExcelEvent_WorkbookNew
        RemoveHandler ExcelEvents.WorkbookClose, AddressOf ExcelEvent_WorkbookClose
        RemoveHandler ExcelEvents.WorkbookRename, AddressOf ExcelEvent_WorkbookRename
        RemoveHandler ExcelEvents.WorkbookBeforeSave, AddressOf ExcelEvent_WorkbookBeforeSave
        RemoveHandler ExcelEvents.WorkbookBeforeClose, AddressOf ExcelEvent_WorkbookBeforeClose
        RemoveHandler ExcelEvents.WorkbookDeactivate, AddressOf ExcelEvent_WorkbookDeactivate
        RemoveHandler ExcelEvents.WorkbookActivate, AddressOf ExcelEvent_WorkbookActivate
        RemoveHandler ExcelEvents.WorkbookPivotTableOpenConnection, AddressOf ExcelEvent_WorkbookPivotTableOpenConnection
        RemoveHandler ExcelEvents.WorkbookPivotTableCloseConnection, AddressOf ExcelEvent_WorkbookPivotTableCloseConnection
        ' The fields are cleared last, after every handler that might read them has been detached.
        _Application = Nothing
        MyRibbon = Nothing
    End Sub

    ''' <summary>
    ''' The add-in's context menu items answer through ContextMenuButton_Click.
    ''' </summary>
    Private Shared Sub Application_SheetBeforeRightClick(ByVal Sh As Object, ByVal Target As Excel.Range, ByRef Cancel As Boolean)
        ' DbApp receives the click callback so it can wire its context menu items back to
        ' ContextMenuButton_Click.
        DbApp.RightClick(Sh, Target, Cancel, AddressOf ContextMenuButton_Click)
    End Sub

    ''' <summary>
    ''' Kept so that Shutdown removes the double-click and right-click handlers from the same
    ''' Application object Startup attached them to.
    ''' </summary>
    Private Shared _Application As Excel.Application

End Class
End Namespace
