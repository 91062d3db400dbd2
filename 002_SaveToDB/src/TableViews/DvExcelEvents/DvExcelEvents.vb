' Routes Excel application events, the ExcelEvents events and the ExcelHook window and idle
' notifications to DvApp, DvRibbonUpdate and the taskbar helpers. Startup must run first. It
' stores the ribbon and the application in shared fields and attaches every handler, and Shutdown
' detaches the same set and clears both fields. Several handlers read MyRibbon.Application, so
' they depend on Startup having run and on Shutdown not having run yet. Most handlers pass their
' event data to the matching DvApp method and then refresh the ribbon, so the ribbon follows the
' active workbook, sheet, window or selection.
Imports Galtario.ExcelEvents
Imports Excel = Microsoft.Office.Interop.Excel
Imports Office = Microsoft.Office.Core

Namespace TableViews.DvExcelEvents
Friend NotInheritable Class DvExcelEvents
    ''' <summary>
    ''' The constructor is private because every member is Shared, so the class is only used through
    ''' its static methods.
    ''' </summary>
    Private Sub New()
    End Sub
    ''' <summary>
    ''' Set by Startup and cleared by Shutdown; the move/size and idle handlers read its
    ''' Application, so they fail if they fire while it is Nothing.
    ''' </summary>
    Private Shared MyRibbon As RibbonTableViews

    Private Shared Sub Application_SheetBeforeDoubleClick(Sh As Object, Target As Excel.Range, ByRef Cancel As Boolean)
        ' If an earlier handler of the same double-click already set Cancel, DvApp is not asked to
        ' act on a double-click that Excel will not carry out.
        If Not Cancel Then
            DvApp.DoubleClick(Sh, Target, Cancel)
        End If
    End Sub

    ''' <summary>
    ''' Event naar een control uit een contextmenu.
    ''' </summary>
    ''' <param name="Ctrl">De control die aangeklikt werd in een contextmenu.</param>
    Private Shared Sub ContextMenuButton_Click(Ctrl As Office.CommandBarButton, ByRef CancelDefault As Boolean)
        ' CancelDefault is passed by reference so DvApp can suppress Excel's own action; the
        ' ribbon is refreshed only when DvApp reports True.
        If DvApp.ContextMenuButton_Click(Ctrl, CancelDefault) Then
            DvRibbonUpdate.UpdateRibbon()
        End If
    End Sub

    Private Shared Sub ExcelEvent_SheetChange(sender As Object, e As SheetChangeEventArgs)
        Dim Target As Excel.Range = e.Target
        ' The event can arrive without a range; there is nothing to check then.
        If Target Is Nothing Then
            Return
        End If

        Dim ws As Excel.Worksheet
        Dim LtObj As Excel.ListObject
        ' If the sheet is not a Worksheet, or reading the range's ListObject throws, the change is
        ' ignored.
        Try
            ws = CType(e.Sh, Excel.Worksheet)
            LtObj = Target.ListObject
        Catch ex As Exception
            Return
        End Try

        ' A change outside any table goes to the auto-filter handling instead of a ribbon refresh.
        If LtObj Is Nothing Then
            DvApp.AutoFilter(ws, Target)
            Return
        End If

        ' Refreshing only for the active sheet keeps changes made by code on background sheets
        ' from redrawing the ribbon.
        If Object.ReferenceEquals(e.Sh, ws.Application.ActiveSheet) Then
            Dim rng As Excel.Range = LtObj.Range

            ' The ribbon refreshes only when the changed range is exactly the whole table. For
            ' example, a change reported as $A$1:$D$10 on a table spanning $A$1:$D$10 refreshes
            ' it, while editing the single cell $B$2 does not.
            If Target.Address() = rng.Address() Then
                DvRibbonUpdate.UpdateRibbon(ws)
            End If

        End If
    End Sub

    Private Shared Sub ExcelEvent_SheetSelectionChange(sender As Object, e As SheetSelectionChangeEventArgs)

        ' The calendar is closed on every selection move; DvRibbonUpdate then decides for itself
        ' whether a full refresh is needed.
        DvApp.CloseCalendar()
        DvRibbonUpdate.UpdateRibbonOnSelectionChange(e.Worksheet, e.Target)

    End Sub

    Private Shared Sub ExcelEvent_SheetPivotTableUpdate(sender As Object, e As SheetPivotTableUpdateEventArgs)
    End Sub

    Private Shared Sub ExcelEvent_WindowActivate(sender As Object, e As WindowActivateEventArgs)
        ' DvApp handles the window first, then the ribbon reads the new active sheet, and last the
        ' taskbar fix may queue an idle retry.
        DvApp.WindowActivate(e.Wb, e.Wn)
        DvRibbonUpdate.UpdateRibbon()
        DvWindowTaskBarFix.FixShowWindowsInTaskbar(e.Wb)
    End Sub

    Private Shared Sub ExcelEvent_WindowDeactivate(sender As Object, e As WindowDeactivateEventArgs)
    End Sub

    Private Shared Sub ExcelEvent_WindowResize(sender As Object, e As WindowResizeEventArgs)
        ' Extra call naar WorkbookWindowMove-methof
        ' Sinds Excel 2010 wordt Window-Move evt niet gevuurd bij verplaatsing van venster
        ' maar bij het loslaten van de maus

        If Not ExcelHook.AppWindowResizing Then
            ' This runs only when ExcelHook.AppWindowResizing is False. The hook's workbook-window
            ' move/size state is cleared before DvApp gets the workbook and window.
            ExcelHook.WorkbookWindowMoveSizeClear()
            DvApp.WindowResize(e.Wb, e.Wn)
        End If

    End Sub

    Private Shared Sub ExcelHook_WorkbookWindowMoveSize(sender As Object,
                                                        e As ExcelHookWindowResizeEventArgs)
        ' The application comes from MyRibbon rather than from the event data, so this needs
        ' Startup to have run.
        DvApp.WorkbookWindowMoveSize(MyRibbon.Application)
        ' vaak nog een window resize event met WindowState = xlNormal na ingedrukte Alt-tab
    End Sub

    ''' <summary>
    ''' Like the workbook-window case, this reads the application through MyRibbon.
    ''' </summary>
    Private Shared Sub ExcelHook_AppWindowMoveSize(sender As Object, e As ExcelHookWindowResizeEventArgs)
        ' Het Idle-event wordt pas aangeroepen nadat het resizen kleiner dan 50% van het
        ' overeenkomende werkvenster is doorlopen.
        DvApp.AppWindowMoveSize(MyRibbon.Application)
    End Sub

    Private Shared Sub ExcelEvent_WorkbookOpen(sender As Object, e As WorkbookOpenEventArgs)
        ' Nodig:
        ' Dit event vuurt af als gebruiker vanuit een Excel-instance een werkboek
        ' probeert te openen die al in een andere Excel-instance open staat.
        ' In alle andere gevallen wordt evt. de beveiliging hervat (functioneert
        ' alleen als het eerste werkblad actief is).        

        DvApp.WorkbookOpen(e.Wb)
    End Sub

    Private Shared Sub ExcelEvent_WorkbookNew(sender As Object, e As WorkbookNewEventArgs)
        ' Nodig:
        ' Nadat macro's bij een geopend/geactiveerd werkboek beveiliging is hersteld,
        ' vuurt dit event af als het om een nieuw werkboek gaat.
        DvApp.WorkbookNew(e.Wb)
    End Sub

    ''' <summary>
    ''' Only the workbook name reaches DvApp, not the Workbook object.
    ''' </summary>
    Private Shared Sub ExcelEvent_WorkbookClose(sender As Object, e As WorkbookCloseEventArgs)
        ' nodig: wordbooklevel-events zoals deze open staat ontkoppelen
        DvApp.WorkbookClose(e.Name)
    End Sub

    Private Shared Sub ExcelEvent_WorkbookBeforeSave(sender As Object, e As WorkbookBeforeSaveEventArgs)
        ' DvApp receives the same workbook both before and after the save, through separate calls.
        DvApp.WorkbookBeforeSave(e.Wb)
    End Sub

    Private Shared Sub ExcelEvent_WorkbookAfterSave(sender As Object, e As WorkbookAfterSaveEventArgs)
        DvApp.WorkbookAfterSave(e.Wb)
    End Sub

    Private Shared Sub ExcelEvent_WorkbookRename(sender As Object, e As WorkbookRenameEventArgs)
        ' Both the workbook and its previous name are passed, so DvApp gets the name as it was
        ' before the rename.
        DvApp.WorkbookRename(e.Wb, e.OldName)
    End Sub


    Private Shared Sub ExcelEvent_WorkbookDeactivate(sender As Object, e As WorkbookDeactivateEventArgs)
        ' DvApp is told first; DeactivateRibbon then disables the dialog buttons and turns the
        ' table controls off.
        DvApp.WorkbookDeactivate(e.Wb)
        ' Ribbon updaten, de meldingszone is nu dicht
        DvRibbonUpdate.DeactivateRibbon()
    End Sub

    Private Shared Sub ExcelEvent_WorkbookActivate(sender As Object, e As WorkbookActivateEventArgs)
        ' The order matters: DvApp, then the ribbon refresh that re-enables the dialog buttons,
        ' and only then the taskbar fix, which the existing note requires after activation.
        DvApp.WorkbookActivate(e.Wb)
        ' Ribbon updaten, de meldingszone is nu open
        DvRibbonUpdate.UpdateRibbon()
        ' Fix moet pas uitgevoerd worden na WorkbookActivate 
        DvWindowTaskBarFix.FixShowWindowsInTaskbar(e.Wb)
    End Sub


    Private Shared Sub ExcelEvent_SheetActivate(sender As Object, e As SheetActivateEventArgs)
        ' After DvApp handles the new sheet, UpdateRibbon() rereads the active sheet and picks its
        ' table or pivot.
        DvApp.SheetActivate(e.Sh)
        DvRibbonUpdate.UpdateRibbon()
    End Sub

    Private Shared Sub ExcelEvent_SheetDelete(sender As Object, e As SheetDeleteEventArgs)
        ' The deleted sheet names arrive as an array from the event data, together with their
        ' workbook.
        DvApp.SheetDelete(e.Workbook, e.DeletedSheetNames())
    End Sub

    Private Shared Sub ExcelEvent_SheetRename(sender As Object, e As SheetRenameEventArgs)
        DvApp.SheetRename(e.Workbook, e.SourceSheetName, e.NewSheetName)
    End Sub

    Private Shared Sub ExcelHook_AppForegroundIdle(sender As Object, e As ExcelHookEventArgs)

        ' The application is taken from MyRibbon, so this handler also depends on Startup.
        Dim app As Excel.Application = MyRibbon.Application
        Dim wb As Excel.Workbook = app.ActiveWorkbook
        ' When no workbook is active, the idle subscription stays as it is and nothing runs.
        If wb IsNot Nothing Then
            ' Taakbar pas fixen. Taakvensters met code uit AutoOpen creëert
            ExcelHook.IdleSubcription("FixShowWindows") = False
            ' The subscription was cleared just before, and FixShowWindowsInTaskbarOnIdle sets it
            ' again when its attempt fails, so a failed fix is retried on the next idle.
            DvWindowTaskBarFix.FixShowWindowsInTaskbarOnIdle(wb)
            ' TaskbarItems tonen/verbergen
            DvWindowTaskBar.ShowHideChildWindows(app)
        End If

    End Sub
    ''' <summary>
    ''' Attaches the handlers to the application's double-click and right-click events and to the
    ''' ExcelEvents and ExcelHook events, and keeps the ribbon they update.
    ''' </summary>
    Friend Shared Sub Startup(ByVal ribbon As RibbonTableViews, ByVal app As Excel.Application)
        ' The application is kept so Shutdown can detach the right-click and double-click handlers
        ' from the same object.
        MyRibbon = ribbon
        _Application = app
        ' Double-click and right-click are attached directly on the Application, because they
        ' carry a ByRef Cancel; everything else comes through the static ExcelEvents and ExcelHook
        ' events.
        AddHandler app.SheetBeforeDoubleClick, AddressOf Application_SheetBeforeDoubleClick
        AddHandler app.SheetBeforeRightClick, AddressOf Application_SheetBeforeRightClick
        AddHandler ExcelEvents.SheetChange, AddressOf ExcelEvent_SheetChange
        AddHandler ExcelEvents.SheetSelectionChange, AddressOf ExcelEvent_SheetSelectionChange
        AddHandler ExcelEvents.SheetPivotTableUpdate, AddressOf ExcelEvent_SheetPivotTableUpdate
        AddHandler ExcelEvents.WindowActivate, AddressOf ExcelEvent_WindowActivate
        AddHandler ExcelEvents.WindowDeactivate, AddressOf ExcelEvent_WindowDeactivate
        AddHandler ExcelEvents.WindowResize, AddressOf ExcelEvent_WindowResize
        AddHandler ExcelEvents.WorkbookOpen, AddressOf ExcelEvent_WorkbookOpen
        AddHandler ExcelEvents.WorkbookNew, AddressOf ExcelEvent_WorkbookNew
        AddHandler ExcelEvents.WorkbookClose, AddressOf ExcelEvent_WorkbookClose
        AddHandler ExcelEvents.WorkbookBeforeSave, AddressOf ExcelEvent_WorkbookBeforeSave
        AddHandler ExcelEvents.WorkbookAfterSave, AddressOf ExcelEvent_WorkbookAfterSave
        AddHandler ExcelEvents.WorkbookRename, AddressOf ExcelEvent_WorkbookRename
        AddHandler ExcelEvents.WorkbookDeactivate, AddressOf ExcelEvent_WorkbookDeactivate
        AddHandler ExcelEvents.WorkbookActivate, AddressOf ExcelEvent_WorkbookActivate
        AddHandler ExcelEvents.SheetActivate, AddressOf ExcelEvent_SheetActivate
        AddHandler ExcelEvents.SheetDelete, AddressOf ExcelEvent_SheetDelete
        AddHandler ExcelEvents.SheetRename, AddressOf ExcelEvent_SheetRename
        AddHandler ExcelHook.WorkbookWindowMoveSize, AddressOf ExcelHook_WorkbookWindowMoveSize
        AddHandler ExcelHook.AppWindowMoveSize, AddressOf ExcelHook_AppWindowMoveSize
        AddHandler ExcelHook.AppForegroundIdle, AddressOf ExcelHook_AppForegroundIdle
    End Sub

    Friend Shared Sub Shutdown()
        ' The Application handlers can only be removed if Startup stored an application; the
        ' static event handlers are removed regardless.
        If _Application IsNot Nothing Then
            RemoveHandler _Application.SheetBeforeDoubleClick, AddressOf Application_SheetBeforeDoubleClick
            RemoveHandler _Application.SheetBeforeRightClick, AddressOf Application_SheetBeforeRightClick
        End If
        RemoveHandler ExcelEvents.SheetChange, AddressOf ExcelEvent_SheetChange
        RemoveHandler ExcelEvents.SheetSelectionChange, AddressOf ExcelEvent_SheetSelectionChange
        RemoveHandler ExcelEvents.SheetPivotTableUpdate, AddressOf ExcelEvent_SheetPivotTableUpdate
        RemoveHandler ExcelEvents.WindowActivate, AddressOf ExcelEvent_WindowActivate
        RemoveHandler ExcelEvents.WindowDeactivate, AddressOf ExcelEvent_WindowDeactivate
        RemoveHandler ExcelEvents.WindowResize, AddressOf ExcelEvent_WindowResize
        RemoveHandler ExcelEvents.WorkbookOpen, AddressOf ExcelEvent_WorkbookOpen
        RemoveHandler ExcelEvents.WorkbookNew, AddressOf ExcelEvent_WorkbookNew
        RemoveHandler ExcelEvents.WorkbookClose, AddressOf ExcelEvent_WorkbookClose
        RemoveHandler ExcelEvents.WorkbookBeforeSave, AddressOf ExcelEvent_WorkbookBeforeSave
        RemoveHandler ExcelEvents.WorkbookAfterSave, AddressOf ExcelEvent_WorkbookAfterSave
        RemoveHandler ExcelEvents.WorkbookRename, AddressOf ExcelEvent_WorkbookRename
        RemoveHandler ExcelEvents.WorkbookDeactivate, AddressOf ExcelEvent_WorkbookDeactivate
        RemoveHandler ExcelEvents.WorkbookActivate, AddressOf ExcelEvent_WorkbookActivate
        RemoveHandler ExcelEvents.SheetActivate, AddressOf ExcelEvent_SheetActivate
        RemoveHandler ExcelEvents.SheetDelete, AddressOf ExcelEvent_SheetDelete
        RemoveHandler ExcelEvents.SheetRename, AddressOf ExcelEvent_SheetRename
        RemoveHandler ExcelHook.WorkbookWindowMoveSize, AddressOf ExcelHook_WorkbookWindowMoveSize
        RemoveHandler ExcelHook.AppWindowMoveSize, AddressOf ExcelHook_AppWindowMoveSize
        RemoveHandler ExcelHook.AppForegroundIdle, AddressOf ExcelHook_AppForegroundIdle
        ' Clearing both fields after detaching leaves nothing holding the ribbon or the
        ' application.
        _Application = Nothing
        MyRibbon = Nothing
    End Sub

    ''' <summary>
    ''' The TableViews context menu items answer through ContextMenuButton_Click.
    ''' </summary>
    Private Shared Sub Application_SheetBeforeRightClick(ByVal Sh As Object, ByVal Target As Excel.Range, ByRef Cancel As Boolean)
        ' ContextMenuButton_Click is handed over as the click callback for the menu items DvApp
        ' adds.
        DvApp.RightClick(Sh, Target, Cancel, AddressOf ContextMenuButton_Click)
    End Sub

    ''' <summary>
    ''' Set by Startup and read only by Shutdown.
    ''' </summary>
    Private Shared _Application As Excel.Application

End Class
End Namespace
