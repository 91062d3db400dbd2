' Subscribes one shared handler per event of ExcelEvents, so that the traced events pass through a
' single class. Attach first runs Detach and then adds each handler. Detach removes the same
' handlers. Because delegates to the same shared method compare equal, RemoveHandler finds the
' ones added earlier, and a repeated Attach leaves each handler subscribed once. Each handler
' receives the sender and the event-args class of its event. The handlers for sheet delete, copy,
' cross-copy and cross-move fetch the name arrays, which come back as clones, and walk them by
' index.
Imports Microsoft.Office.Interop


Namespace Galtario.ExcelEvents

  ''' <summary> Attaches handlers to all events so that they can be traced in one place.
  ''' </summary>
  Friend NotInheritable Class ExcelEventTracer

    ''' <summary>
    ''' With only Shared members and a private constructor, no instance can be created outside the
    ''' class, so it is used only through Attach and Detach.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Detach runs first so that calling Attach twice does not add each handler a second time.
    ''' Without it, every event would reach the same handler twice. On the first call, RemoveHandler
    ''' for a handler that was never added does nothing, so Attach can be called without a prior
    ''' Detach.
    ''' </summary>
    Friend Shared Sub Attach()
      Detach()
      AddHandler ExcelEvents.WindowActivate, AddressOf ExcelEvent_WindowActivate
      AddHandler ExcelEvents.WindowDeactivate, AddressOf ExcelEvent_WindowDeactivate
      AddHandler ExcelEvents.WindowResize, AddressOf ExcelEvent_WindowResize
      AddHandler ExcelEvents.WorkbookOpen, AddressOf ExcelEvent_WorkbookOpen
      AddHandler ExcelEvents.WorkbookNew, AddressOf ExcelEvent_WorkbookNew
      AddHandler ExcelEvents.WorkbookBeforeSave, AddressOf ExcelEvent_WorkbookBeforeSave
      AddHandler ExcelEvents.WorkbookAfterSave, AddressOf ExcelEvent_WorkbookAfterSave
      AddHandler ExcelEvents.WorkbookBeforeClose, AddressOf ExcelEvent_WorkbookBeforeClose
      AddHandler ExcelEvents.WorkbookClose, AddressOf ExcelEvent_WorkbookClose
      AddHandler ExcelEvents.WorkbookActivate, AddressOf ExcelEvent_WorkbookActivate
      AddHandler ExcelEvents.WorkbookDeactivate, AddressOf ExcelEvent_WorkbookDeactivate
      AddHandler ExcelEvents.WorkbookRename, AddressOf ExcelEvent_WorkbookRename
      AddHandler ExcelEvents.WorkbookNewSheet, AddressOf ExcelEvent_WorkbookNewSheet
      AddHandler ExcelEvents.SheetActivate, AddressOf ExcelEvent_SheetActivate
      AddHandler ExcelEvents.SheetDeactivate, AddressOf ExcelEvent_SheetDeactivate
      AddHandler ExcelEvents.SheetChange, AddressOf ExcelEvent_SheetChange
      AddHandler ExcelEvents.SheetSelectionChange, AddressOf ExcelEvent_SheetSelectionChange
      AddHandler ExcelEvents.SheetPivotTableUpdate, AddressOf ExcelEvent_SheetPivotTableUpdate
      AddHandler ExcelEvents.SheetDelete, AddressOf ExcelEvent_SheetDelete
      AddHandler ExcelEvents.SheetRename, AddressOf ExcelEvent_SheetRename
      AddHandler ExcelEvents.SheetCopy, AddressOf ExcelEvent_SheetCopy
      AddHandler ExcelEvents.SheetCrossCopy, AddressOf ExcelEvent_SheetCrossCopy
      AddHandler ExcelEvents.SheetCrossMove, AddressOf ExcelEvent_SheetCrossMove
    End Sub

    ''' <summary>
    ''' Removes the same 23 handlers that Attach adds, using the same event and method pairs. A
    ''' handler added in Attach but missing here would stay subscribed after Detach. Detach can be
    ''' called at any time, including before any Attach.
    ''' </summary>
    Friend Shared Sub Detach()
      RemoveHandler ExcelEvents.WindowActivate, AddressOf ExcelEvent_WindowActivate
      RemoveHandler ExcelEvents.WindowDeactivate, AddressOf ExcelEvent_WindowDeactivate
      RemoveHandler ExcelEvents.WindowResize, AddressOf ExcelEvent_WindowResize
      RemoveHandler ExcelEvents.WorkbookOpen, AddressOf ExcelEvent_WorkbookOpen
      RemoveHandler ExcelEvents.WorkbookNew, AddressOf ExcelEvent_WorkbookNew
      RemoveHandler ExcelEvents.WorkbookBeforeSave, AddressOf ExcelEvent_WorkbookBeforeSave
      RemoveHandler ExcelEvents.WorkbookAfterSave, AddressOf ExcelEvent_WorkbookAfterSave
      RemoveHandler ExcelEvents.WorkbookBeforeClose, AddressOf ExcelEvent_WorkbookBeforeClose
      RemoveHandler ExcelEvents.WorkbookClose, AddressOf ExcelEvent_WorkbookClose
      RemoveHandler ExcelEvents.WorkbookActivate, AddressOf ExcelEvent_WorkbookActivate
      RemoveHandler ExcelEvents.WorkbookDeactivate, AddressOf ExcelEvent_WorkbookDeactivate
      RemoveHandler ExcelEvents.WorkbookRename, AddressOf ExcelEvent_WorkbookRename
      RemoveHandler ExcelEvents.WorkbookNewSheet, AddressOf ExcelEvent_WorkbookNewSheet
      RemoveHandler ExcelEvents.SheetActivate, AddressOf ExcelEvent_SheetActivate
      RemoveHandler ExcelEvents.SheetDeactivate, AddressOf ExcelEvent_SheetDeactivate
      RemoveHandler ExcelEvents.SheetChange, AddressOf ExcelEvent_SheetChange
      RemoveHandler ExcelEvents.SheetSelectionChange, AddressOf ExcelEvent_SheetSelectionChange
      RemoveHandler ExcelEvents.SheetPivotTableUpdate, AddressOf ExcelEvent_SheetPivotTableUpdate
      RemoveHandler ExcelEvents.SheetDelete, AddressOf ExcelEvent_SheetDelete
      RemoveHandler ExcelEvents.SheetRename, AddressOf ExcelEvent_SheetRename
      RemoveHandler ExcelEvents.SheetCopy, AddressOf ExcelEvent_SheetCopy
      RemoveHandler ExcelEvents.SheetCrossCopy, AddressOf ExcelEvent_SheetCrossCopy
      RemoveHandler ExcelEvents.SheetCrossMove, AddressOf ExcelEvent_SheetCrossMove
    End Sub


    ''' <summary>
    ''' Each handler takes the sender and the args class raised with its event, so AddressOf can
    ''' bind it to that event's delegate. If the type of e is changed, the AddHandler and
    ''' RemoveHandler lines for that event must still bind.
    ''' </summary>
    Private Shared Sub ExcelEvent_SheetActivate(ByVal sender As Object, ByVal e As SheetActivateEventArgs)
    End Sub

    Private Shared Sub ExcelEvent_SheetDeactivate(ByVal sender As Object, ByVal e As SheetDeactivateEventArgs)
    End Sub

    Private Shared Sub ExcelEvent_SheetChange(ByVal sender As Object, ByVal e As SheetChangeEventArgs)
    End Sub

    Private Shared Sub ExcelEvent_SheetSelectionChange(ByVal sender As Object, _
    ByVal e As SheetSelectionChangeEventArgs)
    End Sub

    Private Shared Sub ExcelEvent_WindowActivate(ByVal sender As Object, ByVal e As WindowActivateEventArgs)
    End Sub

    Private Shared Sub ExcelEvent_WindowDeactivate(ByVal sender As Object, ByVal e As WindowDeactivateEventArgs)
    End Sub

    Private Shared Sub ExcelEvent_WindowResize(ByVal sender As Object, ByVal e As WindowResizeEventArgs)
    End Sub

    Private Shared Sub ExcelEvent_WorkbookActivate(ByVal sender As Object, ByVal e As WorkbookActivateEventArgs)
    End Sub

    Private Shared Sub ExcelEvent_WorkbookDeactivate(ByVal sender As Object, ByVal e As WorkbookDeactivateEventArgs)
    End Sub

    Private Shared Sub ExcelEvent_WorkbookOpen(ByVal sender As Object, ByVal e As WorkbookOpenEventArgs)
    End Sub

    Private Shared Sub ExcelEvent_WorkbookBeforeSave(ByVal sender As Object, ByVal e As WorkbookBeforeSaveEventArgs)
    End Sub

    Private Shared Sub ExcelEvent_WorkbookAfterSave(ByVal sender As Object, ByVal e As WorkbookAfterSaveEventArgs)
    End Sub

    Private Shared Sub ExcelEvent_WorkbookBeforeClose(ByVal sender As Object, ByVal e As WorkbookBeforeCloseEventArgs)
    End Sub

    Private Shared Sub ExcelEvent_WorkbookNewSheet(ByVal sender As Object, ByVal e As WorkbookNewSheetEventArgs)
    End Sub

    Private Shared Sub ExcelEvent_SheetPivotTableUpdate(ByVal sender As Object, _
        ByVal e As SheetPivotTableUpdateEventArgs)
    End Sub

    Private Shared Sub ExcelEvent_WorkbookPivotTableOpenConnection(ByVal sender As Object, _
        ByVal e As WorkbookPivotTableOpenConnectionEventArgs)
    End Sub

    Private Shared Sub ExcelEvent_WorkbookPivotTableCloseConnection(ByVal sender As Object, _
        ByVal e As WorkbookPivotTableCloseConnectionEventArgs)
    End Sub


    Private Shared Sub ExcelEvent_WorkbookNew(ByVal sender As Object, ByVal e As WorkbookNewEventArgs)
    End Sub

    Private Shared Sub ExcelEvent_WorkbookClose(ByVal sender As Object, ByVal e As WorkbookCloseEventArgs)
    End Sub

    Private Shared Sub ExcelEvent_WorkbookRename(ByVal sender As Object, ByVal e As WorkbookRenameEventArgs)
    End Sub

    Private Shared Sub ExcelEvent_SheetDelete(ByVal sender As Object, ByVal e As SheetDeleteEventArgs)
      ' DeletedSheetNames returns a Clone of the array stored in the args object, so this local
      ' holds a copy. Writing to its elements leaves the names seen by other handlers unchanged.
      Dim deletedSheetNames As String() = e.DeletedSheetNames
      ' The index runs from 0 to Length - 1. For example, three deleted names give i = 0, 1, 2.
      ' For an empty array the upper bound is -1, so the loop body never runs.
      For i As Integer = 0 To deletedSheetNames.Length - 1
      Next

    End Sub

    Private Shared Sub ExcelEvent_SheetRename(ByVal sender As Object, ByVal e As SheetRenameEventArgs)
    End Sub

    Private Shared Sub ExcelEvent_SheetCopy(ByVal sender As Object, ByVal e As SheetCopyEventArgs)
      ' NewSheetNames also returns a clone, so changes to this local array do not reach the args
      ' object or other subscribers.
      Dim newSheetNames As String() = e.NewSheetNames
      For i As Integer = 0 To newSheetNames.Length - 1
      Next
    End Sub

    Private Shared Sub ExcelEvent_SheetCrossCopy(ByVal sender As Object, ByVal e As SheetCrossCopyEventArgs)
      ' The names come from the cloned array for the target workbook's new sheets. The source
      ' workbook is available separately through e.SourceWorkbook.
      Dim newSheetNames As String() = e.NewSheetNames
      For i As Integer = 0 To newSheetNames.Length - 1
      Next
    End Sub

    Private Shared Sub ExcelEvent_SheetCrossMove(ByVal sender As Object, ByVal e As SheetCrossMoveEventArgs)
      ' The source names and the new names are read as two separate cloned arrays. Nothing here
      ' checks that they have the same length, so each loop uses its own bound.
      Dim sourceSheetNames As String() = e.SourceSheetNames
      For i As Integer = 0 To sourceSheetNames.Length - 1
      Next
      ' This second array is walked independently of the first. With two source names and one new
      ' name, the first loop runs for i = 0, 1 and this one only for i = 0.
      Dim newSheetNames As String() = e.NewSheetNames
      For i As Integer = 0 To newSheetNames.Length - 1
      Next
    End Sub

  End Class

End Namespace
