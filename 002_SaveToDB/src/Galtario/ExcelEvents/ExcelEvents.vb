' Keeps a per-workbook record of sheet and chart-sheet names and compares it with the live
' workbooks on Excel application events. From those comparisons it raises higher-level events that
' Excel lacks: workbook new, rename and close, and sheet copy, delete, rename and cross-workbook
' copy or move. Startup attaches private handlers to the Excel application and Shutdown detaches
' them. Each handler updates the records through CheckSheetChanges or the Ex* routines, then
' re-raises the Excel event as a shared .NET event. All state is shared: SheetsList holds the
' records, LastWorkbookName and LastSheetName throttle rescans, and DeactivatedWorkbookName
' carries the workbook left by a WorkbookDeactivate into the next WorkbookActivate or
' WorkbookOpen, which decides whether sheets moved or were copied between books or whether a book
' closed.
Option Explicit On
Option Infer Off

Imports System.Globalization

Imports Microsoft.Office.Interop
Imports Galtario.ExcelCore

Namespace Galtario.ExcelEvents
Friend NotInheritable Class ExcelEvents

	''' <summary>
	''' Result of comparing one workbook's record with its live sheets. Deleted holds recorded names
	''' no longer present, Added holds live names not yet recorded, and Current is the record after
	''' both are applied. When built from a live workbook, Current is the very set stored in
	''' SheetsList, so filling it updates the record itself.
	''' </summary>
	Friend Structure SheetChangeSets
		Friend Current As ISet(Of String)
		Friend Deleted As ISet(Of String)
		Friend Added As ISet(Of String)
	End Structure

	'メソッドと変数を静的にしたい場合は、Moduleを使わず王道に従ってここに記述
	Private Sub New()
	End Sub

	''' <summary>
	''' BooleanSwitch reads its on/off value from the application's diagnostics configuration under
	''' the name DebugExcelEvents and is off when nothing is configured.
	''' </summary>
	Friend Shared Property DebugEvents As New BooleanSwitch("DebugExcelEvents", "Debug ExcelEvents")

	'開かれているエクセルの「シート」をリストします
	Private Shared SheetsList As New Dictionary(Of String, HashSet(Of String))

	'非アクティブテーブル名
	Private Shared DeactivatedWorkbookName As String

	''' <summary>
	''' Name a workbook had when its last BeforeSave ran; AfterSave compares it with the name after
	''' saving to detect a Save As under a new name.
	''' </summary>
	Private Shared WorkbookNameBeforeSave As String = Nothing

	''' <summary>
	''' Workbook and sheet seen by the last sheet event; CheckSheetChanges rescans a workbook only
	''' when either name differs, so repeated edits on one sheet trigger no scan.
	''' </summary>
	Private Shared LastWorkbookName As String = Nothing
	Private Shared LastSheetName As String = Nothing

	''' <summary>
	''' Answers from the recorded sheet list, not from the live workbook, so a sheet added since the
	''' last scan is not found yet. Lookup ignores case because every set in SheetsList is created
	''' in GetCurrentSheets with CurrentCultureIgnoreCase. A COMException while reading the name and
	''' an untracked workbook both give False.
	''' </summary>
	Friend Shared Function SheetExists(ByVal wb As Excel.Workbook, ByVal sheetName As String) As Boolean
		Dim SheetsList1 As HashSet(Of String) = Nothing
		Dim wbName As String
		Try
			wbName = wb.Name
		Catch ex As System.Runtime.InteropServices.COMException
			Return False
		End Try
		If SheetsList.TryGetValue(wbName, SheetsList1) Then
			Return SheetsList1.Contains(sheetName)
		Else
			Return False
		End If
	End Function

	''' <summary>
	''' Replays events for books already open when the add-in starts. Each non-active book gets an
	''' Open, or an Activate when its name has no extension, followed by a Deactivate; the active
	''' book goes last with no Deactivate. Trace with a.xlsx, b.xlsx and active c.xlsx: a is loaded
	''' and its Deactivate sets DeactivatedWorkbookName to a.xlsx; b's Open finds a still open,
	''' checks its sheets and clears the name before loading b; c's Open does the same for b,
	''' leaving nothing pending.
	''' </summary>
	Friend Shared Sub LoadWorkbooksAtStartup(ByVal app As Excel.Application)
		Dim wb As Excel.Workbook = app.ActiveWorkbook
		Dim activeWorkbookName As String = Nothing
		If wb IsNot Nothing Then
			activeWorkbookName = wb.Name
		End If
		For Each book As Excel.Workbook In app.Workbooks
			Dim wbName As String = book.Name
			' Comparison is ordinal; when no workbook is active the name is Nothing and every book
			' goes through this loop.
			If Not String.Equals(wbName, activeWorkbookName, StringComparison.Ordinal) Then
				If String.IsNullOrEmpty(IO.Path.GetExtension(wbName)) Then
					Application_WorkbookActivate(book)
				Else
					Application_WorkbookOpen(book)
				End If
				Application_WorkbookDeactivate(book)
			End If
		Next
		' Handled after the others so this book consumes the last pending Deactivate and its names
		' end up in LastWorkbookName and LastSheetName.
		If wb IsNot Nothing Then
			If String.IsNullOrEmpty(IO.Path.GetExtension(activeWorkbookName)) Then
				Application_WorkbookActivate(wb)
			Else
				Application_WorkbookOpen(wb)
			End If
		End If
	End Sub

	''' <summary>
	''' Lets other code run the same throttled check as the sheet event handlers; it rescans only
	''' when the sheet or workbook differs from the last one seen.
	''' </summary>
	Friend Shared Sub CheckSheet(ByVal sh As Object)
		CheckSheetChanges(sh)
	End Sub

	''' <summary>
	''' Kept so Shutdown can detach from the same application object that Startup attached to.
	''' </summary>
	Private Shared _Application As Excel.Application

	''' <summary>
	''' Attaches the Application_* handlers to Excel's application events.
	''' </summary>
	Friend Shared Sub Startup(ByVal app As Excel.Application)
		' Calling Startup again without Shutdown would attach every handler a second time, so each
		' Excel event would be processed and re-raised twice.
		_Application = app
		AddHandler app.WindowDeactivate, AddressOf Application_WindowDeactivate
		AddHandler app.WindowActivate, AddressOf Application_WindowActivate
		AddHandler app.WindowResize, AddressOf Application_WindowResize
		AddHandler app.SheetActivate, AddressOf Application_SheetActivate
		AddHandler app.SheetDeactivate, AddressOf Application_SheetDeactivate
		AddHandler app.SheetChange, AddressOf Application_SheetChange
		AddHandler app.SheetSelectionChange, AddressOf Application_SheetSelectionChange
		AddHandler app.WorkbookNewSheet, AddressOf Application_WorkbookNewSheet
		AddHandler app.WorkbookOpen, AddressOf Application_WorkbookOpen
		AddHandler app.WorkbookBeforeSave, AddressOf Application_WorkbookBeforeSave
		AddHandler app.WorkbookAfterSave, AddressOf Application_WorkbookAfterSave
		AddHandler app.WorkbookBeforeClose, AddressOf Application_WorkbookBeforeClose
		AddHandler app.WorkbookDeactivate, AddressOf Application_WorkbookDeactivate
		AddHandler app.WorkbookActivate, AddressOf Application_WorkbookActivate
		AddHandler app.SheetPivotTableUpdate, AddressOf Application_SheetPivotTableUpdate
		AddHandler app.WorkbookPivotTableOpenConnection, AddressOf Application_WorkbookPivotTableOpenConnection
		AddHandler app.WorkbookPivotTableCloseConnection, AddressOf Application_WorkbookPivotTableCloseConnection
	End Sub

	''' <summary>
	''' Reports the workbooks closed since the last event (Excel closes its workbooks before it shuts
	''' the add-ins down), detaches the handlers and forgets the workbooks, as a new start expects.
	''' </summary>
	Friend Shared Sub Shutdown()
		Dim app As Excel.Application = _Application
		' Nothing when Startup never ran or Shutdown already ran, so a second call does nothing.
		If app Is Nothing Then Exit Sub
		CheckWorkbookClose(app)
		RemoveHandler app.WindowDeactivate, AddressOf Application_WindowDeactivate
		RemoveHandler app.WindowActivate, AddressOf Application_WindowActivate
		RemoveHandler app.WindowResize, AddressOf Application_WindowResize
		RemoveHandler app.SheetActivate, AddressOf Application_SheetActivate
		RemoveHandler app.SheetDeactivate, AddressOf Application_SheetDeactivate
		RemoveHandler app.SheetChange, AddressOf Application_SheetChange
		RemoveHandler app.SheetSelectionChange, AddressOf Application_SheetSelectionChange
		RemoveHandler app.WorkbookNewSheet, AddressOf Application_WorkbookNewSheet
		RemoveHandler app.WorkbookOpen, AddressOf Application_WorkbookOpen
		RemoveHandler app.WorkbookBeforeSave, AddressOf Application_WorkbookBeforeSave
		RemoveHandler app.WorkbookAfterSave, AddressOf Application_WorkbookAfterSave
		RemoveHandler app.WorkbookBeforeClose, AddressOf Application_WorkbookBeforeClose
		RemoveHandler app.WorkbookDeactivate, AddressOf Application_WorkbookDeactivate
		RemoveHandler app.WorkbookActivate, AddressOf Application_WorkbookActivate
		RemoveHandler app.SheetPivotTableUpdate, AddressOf Application_SheetPivotTableUpdate
		RemoveHandler app.WorkbookPivotTableOpenConnection, AddressOf Application_WorkbookPivotTableOpenConnection
		RemoveHandler app.WorkbookPivotTableCloseConnection, AddressOf Application_WorkbookPivotTableCloseConnection
		' Cleared after the close check so those workbooks are reported first; the next Startup
		' and LoadWorkbooksAtStartup rebuild the records from scratch.
		SheetsList.Clear()
		DeactivatedWorkbookName = Nothing
		_Application = Nothing
	End Sub

#Region "Excel Add-in event."

	''' <summary>
	''' Each Application_* handler below first updates the records and then re-raises the Excel
	''' event as a shared event, with the workbook or sheet as sender. The listed exception types
	''' are shown in a message box instead of propagating back into Excel's COM event call; any
	''' other exception type still propagates.
	''' </summary>
	Public Shared Event WindowDeactivate As EventHandler(Of WindowDeactivateEventArgs)

	Private Shared Sub Application_WindowDeactivate(ByVal wb As Excel.Workbook, ByVal wn As Excel.Window)
		Try
		Catch ex As Exception
		End Try

		' Runs before raising, so a workbook whose current name is untracked gets its record moved
		' and WorkbookRename raised before subscribers see the deactivation.
		Try
			CheckWorkbookRename(wb)
			RaiseEvent WindowDeactivate(wb, New WindowDeactivateEventArgs(wb, wn))
		Catch ex As System.Runtime.InteropServices.ExternalException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.ArgumentException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.NullReferenceException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.FormatException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.OverflowException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		End Try
	End Sub

	Public Shared Event WindowActivate As EventHandler(Of WindowActivateEventArgs)

	Private Shared Sub Application_WindowActivate(ByVal wb As Excel.Workbook, ByVal wn As Excel.Window)
		Try

			RaiseEvent WindowActivate(wb, New WindowActivateEventArgs(wb, wn))
		Catch ex As System.Runtime.InteropServices.ExternalException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.ArgumentException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.NullReferenceException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.FormatException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.OverflowException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		End Try
	End Sub

	Public Shared Event WindowResize As EventHandler(Of WindowResizeEventArgs)

	Private Shared Sub Application_WindowResize(ByVal wb As Excel.Workbook, ByVal wn As Excel.Window)
		Try

			RaiseEvent WindowResize(wb, New WindowResizeEventArgs(wb, wn))
		Catch ex As System.Runtime.InteropServices.ExternalException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.ArgumentException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.NullReferenceException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.FormatException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.OverflowException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		End Try
	End Sub

	Public Shared Event SheetActivate As EventHandler(Of SheetActivateEventArgs)

	Private Shared Sub Application_SheetActivate(ByVal sh As Object)
		Try

			' Sheet events first let CheckSheetChanges detect copies, deletions and renames made
			' since the last scan, so subscribers receive those events before this one.
			CheckSheetChanges(sh)
			RaiseEvent SheetActivate(sh, New SheetActivateEventArgs(sh))
		Catch ex As System.Runtime.InteropServices.ExternalException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.ArgumentException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.NullReferenceException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.FormatException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.OverflowException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		End Try
	End Sub

	Public Shared Event SheetDeactivate As EventHandler(Of SheetDeactivateEventArgs)

	Private Shared Sub Application_SheetDeactivate(ByVal sh As Object)
		Try

			CheckSheetChanges(sh)
			RaiseEvent SheetDeactivate(sh, New SheetDeactivateEventArgs(sh))
		Catch ex As System.Runtime.InteropServices.ExternalException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.ArgumentException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.NullReferenceException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.FormatException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.OverflowException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		End Try
	End Sub

	Public Shared Event SheetChange As EventHandler(Of SheetChangeEventArgs)

	Private Shared Sub Application_SheetChange(ByVal sh As Object, ByVal target As Excel.Range)
		Try

			CheckSheetChanges(sh)
			RaiseEvent SheetChange(sh, New SheetChangeEventArgs(sh, target))
		Catch ex As System.Runtime.InteropServices.ExternalException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.ArgumentException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.NullReferenceException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.FormatException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.OverflowException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		End Try
	End Sub

	Public Shared Event SheetSelectionChange As EventHandler(Of SheetSelectionChangeEventArgs)

	Private Shared Sub Application_SheetSelectionChange(ByVal sh As Object, ByVal target As Excel.Range)
		Try
			' While ExcelFunctions.IsSendingKeys reports true, selection changes are ignored
			' entirely: no rescan and no event.
			If ExcelFunctions.IsSendingKeys Then
				Return
			End If
			CheckSheetChanges(sh)
			RaiseEvent SheetSelectionChange(sh, New SheetSelectionChangeEventArgs(sh, target))
		Catch ex As System.Runtime.InteropServices.COMException
			' Excelがセルの内容を編集中にWindowsが終了しようとすると発生する
			Return
		Catch ex As System.Runtime.InteropServices.ExternalException
			' COMException derives from ExternalException, so the silent COMException clause above
			' must stay first; other external exceptions still reach this message.
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.ArgumentException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.NullReferenceException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.FormatException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.OverflowException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		End Try
	End Sub

	Public Shared Event WorkbookNewSheet As EventHandler(Of WorkbookNewSheetEventArgs)

	Private Shared Sub Application_WorkbookNewSheet(ByVal wb As Excel.Workbook, ByVal sh As Object)
		Try

			ExWorkbookNewSheet(wb, sh)
		Catch ex As System.Runtime.InteropServices.ExternalException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.ArgumentException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.NullReferenceException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.FormatException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.OverflowException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		End Try
	End Sub

	Public Shared Event WorkbookOpen As EventHandler(Of WorkbookOpenEventArgs)

	Private Shared Sub Application_WorkbookOpen(ByVal wb As Excel.Workbook)
		Try

			ExWorkbookOpen(wb)
		Catch ex As System.Runtime.InteropServices.ExternalException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.ArgumentException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.NullReferenceException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.FormatException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.OverflowException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		End Try
	End Sub

	Public Shared Event WorkbookBeforeSave As EventHandler(Of WorkbookBeforeSaveEventArgs)

	Private Shared Sub Application_WorkbookBeforeSave(ByVal wb As Excel.Workbook, ByVal SaveAsUI As Boolean, ByRef Cancel As Boolean)
		Try

			' Sheet changes are settled under the current name before saving, so the record that
			' AfterSave may move to a new name is up to date.
			CheckWorkbookChanges(wb)
			Dim e As New WorkbookBeforeSaveEventArgs(wb, SaveAsUI, Cancel)
			RaiseEvent WorkbookBeforeSave(wb, e)
			' Copying Cancel back lets any subscriber cancel the save. The name is then remembered
			' for AfterSave; if the arguments or a subscriber throw, the remembered name keeps its
			' previous value.
			Cancel = e.Cancel
			'コピー後ブックの「エクセルファイルとして保存」を行った後、ブックを閉じた場合、WorkbookAfterSaveが呼ばれない
			WorkbookNameBeforeSave = wb.Name 'Save後　Save前　名称が異なるたま＝Save asの時
		Catch ex As System.Runtime.InteropServices.ExternalException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.ArgumentException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.NullReferenceException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.FormatException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.OverflowException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		End Try
	End Sub

	Public Shared Event WorkbookAfterSave As EventHandler(Of WorkbookAfterSaveEventArgs)

	Private Shared Sub Application_WorkbookAfterSave(ByVal wb As Excel.Workbook, ByVal Success As Boolean)
		Try
			'コピー後ブックの「エクセルファイルとして保存」を行った後、ブックを閉じた場合、BeforeCloseが呼ばれ、
			'ブックの状態の確認時にシートの名前が未保存にで取得されブック名が重複する
			Dim workbookName As String = wb.Name
			' The record moves only when a pre-save name exists, differs ignoring case, and is
			' still tracked. Example: Book1 saved as Sales.xlsx gives the Book1 set the key
			' Sales.xlsx and raises WorkbookRename with Book1 as the old name; a plain Save keeps
			' the name and skips this.
			If _
				Not String.IsNullOrEmpty(WorkbookNameBeforeSave) AndAlso
				Not String.Equals(workbookName, WorkbookNameBeforeSave, StringComparison.OrdinalIgnoreCase) AndAlso
				SheetsList.ContainsKey(WorkbookNameBeforeSave) Then
				SheetsList(workbookName) = SheetsList(WorkbookNameBeforeSave)
				SheetsList.Remove(WorkbookNameBeforeSave)
				RaiseEvent WorkbookRename(wb, New WorkbookRenameEventArgs(wb, WorkbookNameBeforeSave))
			End If

			' Refreshed so a later AfterSave with no BeforeSave in between compares against this
			' save's name rather than an older one.
			WorkbookNameBeforeSave = wb.Name '名前がないときはアクティベイトイベント後にAfterが発生しここで行うときはSave As キャンセルの時

			' Resets the throttle so the next sheet event on the active sheet does not trigger a
			' rescan.
			SetLastNames(wb)
			RaiseEvent WorkbookAfterSave(wb, New WorkbookAfterSaveEventArgs(wb, Success))
		Catch ex As System.Runtime.InteropServices.ExternalException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.ArgumentException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.NullReferenceException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.FormatException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.OverflowException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		End Try
	End Sub

	Public Shared Event WorkbookBeforeClose As EventHandler(Of WorkbookBeforeCloseEventArgs)

	Private Shared Sub Application_WorkbookBeforeClose(ByVal wb As Excel.Workbook, ByRef Cancel As Boolean)
		Try

			' Changes are reported before the close, so subscribers get copy, delete or rename
			' events while the workbook is still open. The record stays until a later open,
			' activate or shutdown finds the book gone, and copying e.Cancel back lets a
			' subscriber stop the close.
			CheckWorkbookChanges(wb)
			Dim e As New WorkbookBeforeCloseEventArgs(wb, Cancel)
			RaiseEvent WorkbookBeforeClose(wb, e)
			Cancel = e.Cancel
		Catch ex As System.Runtime.InteropServices.ExternalException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.ArgumentException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.NullReferenceException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.FormatException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.OverflowException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		End Try

	End Sub

	Public Shared Event WorkbookDeactivate As EventHandler(Of WorkbookDeactivateEventArgs)

	Private Shared Sub Application_WorkbookDeactivate(ByVal wb As Excel.Workbook)
		Try

			' Only records the name; the following Activate or Open consumes it to detect
			' cross-book moves and closes.
			ExWorkbookDeactivate(wb)
		Catch ex As System.Runtime.InteropServices.ExternalException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.ArgumentException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.NullReferenceException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.FormatException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.OverflowException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		End Try
	End Sub

	Public Shared Event WorkbookActivate As EventHandler(Of WorkbookActivateEventArgs)

	Private Shared Sub Application_WorkbookActivate(ByVal wb As Excel.Workbook)
		Try

			' May hand over to ExWorkbookOpen when a saved workbook is not tracked yet.
			ExWorkbookActivate(wb)
		Catch ex As System.Runtime.InteropServices.ExternalException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.ArgumentException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.NullReferenceException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.FormatException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.OverflowException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		End Try
	End Sub

	Public Shared Event SheetPivotTableUpdate As EventHandler(Of SheetPivotTableUpdateEventArgs)

	Private Shared Sub Application_SheetPivotTableUpdate(ByVal sh As Object, ByVal target As Excel.PivotTable)
		Try

			CheckSheetChanges(sh)
			RaiseEvent SheetPivotTableUpdate(sh, New SheetPivotTableUpdateEventArgs(sh, target))
		Catch ex As System.Runtime.InteropServices.ExternalException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.ArgumentException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.NullReferenceException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.FormatException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.OverflowException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		End Try
	End Sub

	Public Shared Event WorkbookPivotTableOpenConnection As EventHandler(Of WorkbookPivotTableOpenConnectionEventArgs)

	Private Shared Sub Application_WorkbookPivotTableOpenConnection(ByVal wb As Excel.Workbook, ByVal target As Excel.PivotTable)
		Try
			' Pivot connection events touch no records and are only re-raised.
			Dim e As New WorkbookPivotTableOpenConnectionEventArgs(wb, target)
			RaiseEvent WorkbookPivotTableOpenConnection(wb, e)
		Catch ex As System.Runtime.InteropServices.ExternalException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.ArgumentException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.NullReferenceException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.FormatException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.OverflowException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		End Try
	End Sub

	Public Shared Event WorkbookPivotTableCloseConnection As EventHandler(Of WorkbookPivotTableCloseConnectionEventArgs)

	Private Shared Sub Application_WorkbookPivotTableCloseConnection _
	(ByVal wb As Excel.Workbook, ByVal target As Excel.PivotTable)
		Try
			Dim e As New WorkbookPivotTableCloseConnectionEventArgs(wb, target)
			RaiseEvent WorkbookPivotTableCloseConnection(wb, e)
		Catch ex As System.Runtime.InteropServices.ExternalException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.ArgumentException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.NullReferenceException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.FormatException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		Catch ex As System.OverflowException
			MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
		End Try
	End Sub

	''' <summary>
	''' Raised from ExWorkbookActivate, not from an Excel handler, when every sheet of the activated
	''' book is newly recorded.
	''' </summary>
	Public Shared Event WorkbookNew As EventHandler(Of WorkbookNewEventArgs)

#End Region

	''' <summary>
	''' This event and the ones below come only from this class's own comparisons. WorkbookRename
	''' comes from AfterSave and CheckWorkbookRename, and WorkbookClose from ExWorkbookClose.
	''' SheetCopy, SheetDelete and SheetRename come from CheckWorkbookChanges, and SheetRename also
	''' from ExWorkbookActivate.
	''' </summary>
	Public Shared Event WorkbookRename As EventHandler(Of WorkbookRenameEventArgs)

	Public Shared Event WorkbookClose As EventHandler(Of WorkbookCloseEventArgs)

	Public Shared Event SheetDelete As EventHandler(Of SheetDeleteEventArgs)

	Public Shared Event SheetRename As EventHandler(Of SheetRenameEventArgs)

	Public Shared Event SheetCopy As EventHandler(Of SheetCopyEventArgs)

	''' <summary>
	''' SheetCrossCopy and SheetCrossMove are raised from ExWorkbookActivate when sheets appear in
	''' the activated book while another book has just been left.
	''' </summary>
	Public Shared Event SheetCrossCopy As EventHandler(Of SheetCrossCopyEventArgs)

	Public Shared Event SheetCrossMove As EventHandler(Of SheetCrossMoveEventArgs)

	''' <summary>
	''' Reports each tracked workbook that is no longer open, and equal counts skip the scan
	''' altogether. Names are collected first because ExWorkbookClose removes entries from
	''' SheetsList, which would break enumeration of its Keys.
	''' </summary>
	Private Shared Sub CheckWorkbookClose(ByVal app As Excel.Application)
		Dim wbNames As New HashSet(Of String)
		For Each wb As Excel.Workbook In app.Workbooks
			wbNames.Add(wb.Name)
		Next
		If wbNames.Count <> SheetsList.Count Then
			Dim closeNames As New List(Of String)
			For Each wbName As String In SheetsList.Keys
				If Not wbNames.Contains(wbName) Then
					closeNames.Add(wbName)
				End If
			Next
			For Each wbName As String In closeNames
				ExWorkbookClose(app, wbName)
			Next
		End If
	End Sub

	''' <summary>
	''' Treats an untracked name as a rename only when exactly one tracked workbook has vanished
	''' from Excel, in which case that book's record moves to the new name. With no vanished book,
	''' or two or more, nothing changes here.
	''' </summary>
	Private Shared Sub CheckWorkbookRename(ByVal wb As Excel.Workbook)
		If Not SheetsList.ContainsKey(wb.Name) Then
			Dim app As Excel.Application = wb.Application
			Dim wbNames As New HashSet(Of String)
			For Each X As Excel.Workbook In app.Workbooks
				wbNames.Add(X.Name)
			Next
			Dim deleteNames As New List(Of String)
			For Each wbName As String In SheetsList.Keys
				If Not wbNames.Contains(wbName) Then
					deleteNames.Add(wbName)
				End If
			Next
			If deleteNames.Count = 1 Then
				SheetsList(wb.Name) = SheetsList(deleteNames(0))
				SheetsList.Remove(deleteNames(0))
				RaiseEvent WorkbookRename(wb, New WorkbookRenameEventArgs(wb, deleteNames(0)))
			End If
		End If

	End Sub


	''' <summary>
	''' Compares the record for workbookName with the live workbook. When wb is Nothing the book is
	''' no longer open, so the record is returned unchanged as Current with empty Deleted and Added;
	''' workbookName must then be tracked, because SheetsList(workbookName) throws otherwise.
	''' Worksheets and chart sheets are scanned separately because Workbook.Worksheets excludes
	''' chart sheets.
	''' </summary>
	Private Shared Function GetSheetChangeSets(ByVal wb As Excel.Workbook, ByVal workbookName As String) As SheetChangeSets
		If wb Is Nothing Then
			Return New SheetChangeSets With _
			{
				.Current = SheetsList(workbookName),
				.Deleted = New HashSet(Of String),
				.Added = New HashSet(Of String)
			}
		Else
			Dim changeSets As New SheetChangeSets
			changeSets.Current = GetCurrentSheets(wb)
			' Deleted ignores case like the record, so renaming sheet1 to Sheet1 is not seen as a
			' change; Added uses the default ordinal comparer.
			changeSets.Deleted = New HashSet(Of String)(StringComparer.CurrentCultureIgnoreCase)
			changeSets.Added = New HashSet(Of String)

			' An empty record means the workbook is seen for the first time. Every sheet then goes
			' into both Current and Added, and Current.Count = Added.Count is how
			' ExWorkbookActivate recognises a new workbook.
			If changeSets.Current.Count = 0 Then
				For Each ws As Excel.Worksheet In wb.Worksheets
					Dim sn As String = ws.Name
					changeSets.Current.Add(sn)
					changeSets.Added.Add(sn)
				Next
				For Each ch As Excel.Chart In wb.Charts
					Dim cn As String = ch.Name
					changeSets.Current.Add(cn)
					changeSets.Added.Add(cn)
				Next
				Return changeSets
			End If
			'ここで作成されるDeletesは削除されたシート名のリスト
			For X As Integer = 0 To changeSets.Current.Count - 1 _
			: changeSets.Deleted.Add(changeSets.Current(X)) : Next
			' Deleted starts as a copy of the record, and each live sheet found in it is struck
			' off; live sheets not in it are new. Example: record {Sheet1, Sheet2}, live Sheet1
			' and Data gives Deleted {Sheet2}, Added {Data} and Current {Sheet1, Data}, which
			' CheckWorkbookChanges reports as a rename of Sheet2 to Data.
			For Each ws As Excel.Worksheet In wb.Worksheets
				Dim sheetName As String = ws.Name
				If Not changeSets.Deleted.Remove(sheetName) Then
					changeSets.Added.Add(sheetName)
					changeSets.Current.Add(sheetName)
				End If
			Next
			For Each ch As Excel.Chart In wb.Charts
				Dim chartName As String = ch.Name
				If Not changeSets.Deleted.Remove(chartName) Then
					changeSets.Added.Add(chartName)
					changeSets.Current.Add(chartName)
				End If
			Next
			' Applying the deletions last leaves the stored record equal to the live sheet names.
			For X As Integer = 0 To changeSets.Deleted.Count - 1 _
			: changeSets.Current.Remove(changeSets.Deleted(X)) : Next
			Return changeSets
		End If
	End Function

	''' <summary>
	''' Returns the stored set itself, creating and storing an empty case-insensitive set for an
	''' unknown workbook; callers that add to the result therefore update SheetsList directly.
	''' </summary>
	Private Shared Function GetCurrentSheets(ByVal wb As Excel.Workbook) As ISet(Of String)
		Dim SheetsList1 As HashSet(Of String) = Nothing
		If Not SheetsList.TryGetValue(wb.Name, SheetsList1) Then
			SheetsList1 = New HashSet(Of String)(StringComparer.CurrentCultureIgnoreCase)
			SheetsList.Add(wb.Name, SheetsList1)
		End If
		Return SheetsList1
	End Function

	''' <summary>
	''' Fills the record only when it is empty, so a workbook already tracked keeps its record and
	''' no change is detected here.
	''' </summary>
	Private Shared Sub LoadWorkbook(ByVal wb As Excel.Workbook)
		Dim SheetsList1 As ISet(Of String) = GetCurrentSheets(wb)

		If SheetsList1.Count = 0 Then
			For Each ws As Excel.Worksheet In wb.Worksheets
				SheetsList1.Add(ws.Name)
			Next
			For Each ws As Excel.Chart In wb.Charts
				SheetsList1.Add(ws.Name)
			Next
		End If
	End Sub

	''' <summary>
	''' Matches ignoring case, unlike the SheetsList keys. Returns Nothing when the workbook is no
	''' longer open, which callers take as the sign that it was closed.
	''' </summary>
	Private Shared Function FindWorkbookByName(ByVal app As Excel.Application, ByVal workbookName As String) As Excel.Workbook
		For Each wb As Excel.Workbook In app.Workbooks
			If String.Equals(wb.Name, workbookName, StringComparison.OrdinalIgnoreCase) Then
				Return wb
			End If
		Next
		Return Nothing
	End Function

	Private Shared Sub ExWorkbookClose(ByVal app As Excel.Application, ByVal name As String)
		' Removing before raising means WorkbookClose subscribers already find the workbook
		' untracked.
		SheetsList.Remove(name)
		RaiseEvent WorkbookClose(app, New WorkbookCloseEventArgs(name))
	End Sub

	Private Shared Sub ExWorkbookOpen(ByVal wb As Excel.Workbook)

		Dim app As Excel.Application = wb.Application
		Dim workbookName As String = wb.Name

		' A pending deactivated name is settled first. If it equals the name being opened, its old
		' record is dropped with a WorkbookClose so the book loads afresh; if that book is gone it
		' is reported closed; if it is still open its sheets are checked. Without a pending name,
		' a tracked workbook with exactly one window is likewise dropped and reloaded, and any
		' other window count leaves it alone.
		If DeactivatedWorkbookName IsNot Nothing Then
			'クリップボードコピー時にApplicationイベントで閉じたブックを渡されない時がある（ActivateとDeactivateのみ）
			'その時は。OpenするとSheetsListにその時写っていなく、渡されたブックは開いているブックなのでオープンイベント集めてしまう
			'その時はWorkbookDeactivateでこの事態を避けている
			If String.Equals(workbookName, DeactivatedWorkbookName, StringComparison.OrdinalIgnoreCase) Then
				'クリップボードコピー時にアクティベートイベント前にオープンイベントが飛んできたりする
				ExWorkbookClose(app, DeactivatedWorkbookName)
			Else
				Dim wbDeactivated As Excel.Workbook = FindWorkbookByName(app, DeactivatedWorkbookName)
				If wbDeactivated Is Nothing Then
					'Close　Eventを発生させる
					ExWorkbookClose(app, DeactivatedWorkbookName)
				Else
					CheckWorkbookChanges(wbDeactivated)
				End If
			End If
			DeactivatedWorkbookName = Nothing
		Else
			If SheetsList.ContainsKey(workbookName) Then
				'CSVの読込時　アクティベイトイベント化されるのでオープンイベント発生
				If wb.Windows.Count <> 1 Then
					Return
				End If
				ExWorkbookClose(app, workbookName)
			End If
		End If

		' Only an untracked workbook is loaded and announced, so an Open for a book that is still
		' tracked raises no WorkbookOpen.
		If Not SheetsList.ContainsKey(workbookName) Then
			LoadWorkbook(wb)
			SetLastNames(wb)
			RaiseEvent WorkbookOpen(wb, New WorkbookOpenEventArgs(wb))
		End If
	End Sub

	Private Shared Sub ExWorkbookDeactivate(ByVal wb As Excel.Workbook)
		'アクティベートイベントをWorkbook取りこぼし対策のため再現している。このイベントに対応するために。
		DeactivatedWorkbookName = wb.Name 'アクティベイトイベント処理でＤe..._タイミングによってはBeforeSaveよりも先に起こる
		RaiseEvent WorkbookDeactivate(wb, New WorkbookDeactivateEventArgs(wb))

	End Sub

	Private Shared Sub ExWorkbookActivate(ByVal wb As Excel.Workbook)
		Dim app As Excel.Application = wb.Application
		Dim workbookName As String = wb.Name

		' A tracked workbook, or one whose name has no extension, is compared here. A saved book
		' not yet tracked is handled as an open instead, and none of the code below runs for it.
		If Not SheetsList.ContainsKey(workbookName _
			) AndAlso IO.Path.GetExtension(workbookName) > "" Then
			ExWorkbookOpen(wb)
			Return
		End If

		Dim wcs As SheetChangeSets = GetSheetChangeSets(wb, workbookName)

		' True when the record was empty before this scan, since then every current sheet counts
		' as added.
		If wcs.Current.Count = wcs.Added.Count Then
			RaiseEvent WorkbookNew(wb, New WorkbookNewEventArgs(wb))
		End If

		SetLastNames(wb)
		RaiseEvent WorkbookActivate(wb, New WorkbookActivateEventArgs(wb))

		'クリップボードコピー時にDEActivateイベントでワークブックの設定がされなく、連続してワークブックがアクティベイトされきた場合
		'以下の条件分岐をしている
		If DeactivatedWorkbookName Is Nothing Then
			' Without a pending deactivated name, a tracked workbook missing from Excel is taken
			' as the one just left. Equal counts mean none is missing and the method ends, and
			' only the first missing name found is used.
			If app.Workbooks.Count = SheetsList.Count Then
				Return
			End If
			Dim workbookNames As New HashSet(Of String)
			For Each X As Excel.Workbook In app.Workbooks
				workbookNames.Add(X.Name)
			Next
			For Each deactivatedName As String In SheetsList.Keys
				If Not workbookNames.Contains(deactivatedName) Then
					DeactivatedWorkbookName = deactivatedName
					Exit For
				End If
			Next
			If DeactivatedWorkbookName Is Nothing Then
				Return
			End If
		End If

		' deactivatedBook is Nothing when the left workbook has closed, and dcs is then just its
		' stored record with nothing added or deleted.
		If SheetsList.ContainsKey(DeactivatedWorkbookName) Then
			Dim deactivatedBook As Excel.Workbook = FindWorkbookByName(wb.Application, DeactivatedWorkbookName)
			Dim dcs As SheetChangeSets = GetSheetChangeSets(deactivatedBook, DeactivatedWorkbookName)
			' A single lost sheet and a single gained sheet in the left book are reported as a
			' rename there and cleared, so they are not then counted toward a cross-book move.
			If deactivatedBook IsNot Nothing AndAlso dcs.Added.Count > 0 AndAlso _
			dcs.Deleted.Count = 1 And dcs.Added.Count = 1 Then
				RaiseEvent SheetRename(deactivatedBook, New SheetRenameEventArgs(deactivatedBook, dcs.Deleted.ElementAt(0), dcs.Added.ElementAt(0)))
				dcs.Added.Clear()
				dcs.Deleted.Clear()
			End If
			If wcs.Added.Count > 0 Then
				' Sheets that appear in the activated book are attributed to the left book. If
				' that book closed, a move is reported when the activated name, upper-cased
				' invariantly, contains .XLS or the book now has more sheets than the closed
				' book's record. Example: a closed book recorded with 3 sheets and an activated
				' book of 4 sheets with 1 added gives a move listing all 3 recorded names.
				If deactivatedBook Is Nothing Then
					If workbookName.ToUpper(CultureInfo.InvariantCulture _
					).Contains(".XLS") OrElse wcs.Current.Count > dcs.Current.Count Then
						RaiseEvent SheetCrossMove(wb, New SheetCrossMoveEventArgs(wb, DeactivatedWorkbookName, dcs.Current.ToArray, wcs.Added.ToArray))
					End If
				Else
					' If the left book is still open and lost sheets, those sheets moved. If it
					' lost none they were copied, but a copy is reported only when some added
					' worksheet has a used range other than $A$1. Empty is set on the first such
					' sheet, and chart sheets or sheets whose range cannot be read do not count.
					If dcs.Deleted.Count > 0 Then
						RaiseEvent SheetCrossMove(wb, New SheetCrossMoveEventArgs(wb, DeactivatedWorkbookName, dcs.Deleted.ToArray, wcs.Added.ToArray))
					Else
						Dim Empty As Boolean = False
						For Each sheetName As String In wcs.Added
							Dim obj As Object = wb.Sheets(sheetName)
							If ExcelFunctions.GetSheetType(obj) = Excel.XlSheetType.xlWorksheet Then
								Dim w As Excel.Worksheet = obj
								Try
									If w.UsedRange IsNot Nothing AndAlso w.UsedRange.Address <> "$A$1" Then
										Empty = True
										Exit For
									End If
								Catch ex As Exception
								End Try
							End If
						Next
						If Empty Then
							RaiseEvent SheetCrossCopy(wb, New SheetCrossCopyEventArgs(wb, deactivatedBook, wcs.Added.ToArray))
						End If
					End If
				End If
			End If
			' A closed left book is reported, and its record dropped, only after the move check
			' that needed that record.
			If deactivatedBook Is Nothing Then
				ExWorkbookClose(app, DeactivatedWorkbookName)
			End If
			' Cleared so the next Activate or Open does not reuse it.
			DeactivatedWorkbookName = Nothing
		End If
	End Sub

	Private Shared Sub ExWorkbookNewSheet(ByVal wb As Excel.Workbook, ByVal sh As Object)
		' Adding the name first means the scan below finds the new sheet already recorded, so no
		' SheetCopy is raised for a sheet that Excel has just reported as new.
		GetCurrentSheets(wb).Add(ExcelFunctions.GetSheetName(sh))
		CheckSheetChanges(sh)
		RaiseEvent WorkbookNewSheet(sh, New WorkbookNewSheetEventArgs(wb, sh))
	End Sub

	''' <summary>
	''' A Nothing sheet is ignored. Otherwise the workbook is rescanned only when the sheet or
	''' workbook name differs ordinally from the last one seen, and the last names are updated after
	''' the scan.
	''' </summary>
	Private Shared Sub CheckSheetChanges(ByVal sh As Object)
		If sh Is Nothing Then
			Return
		End If
		Dim wb As Excel.Workbook = ExcelFunctions.GetSheetWorkbook(sh)
		Dim workbookName As String = wb.Name
		Dim sheetName As String = ExcelFunctions.GetSheetName(sh)
		If _
			Not String.Equals(LastSheetName, sheetName, StringComparison.Ordinal) OrElse
			Not String.Equals(LastWorkbookName, workbookName, StringComparison.Ordinal) Then
			CheckWorkbookChanges(wb)
			LastWorkbookName = workbookName
			LastSheetName = sheetName
		End If
	End Sub

	''' <summary>
	''' Seeds the throttle from the active sheet; with no active sheet LastSheetName becomes
	''' Nothing, so the next sheet event always rescans.
	''' </summary>
	Private Shared Sub SetLastNames(ByVal wb As Excel.Workbook)
		LastWorkbookName = wb.Name
		Dim sh As Object = wb.ActiveSheet
		If sh IsNot Nothing Then
			LastSheetName = ExcelFunctions.GetSheetName(sh)
		Else
			LastSheetName = Nothing
		End If
	End Sub

	''' <summary>
	''' Turns one comparison into at most one kind of change report: only additions give SheetCopy,
	''' only deletions give SheetDelete, and one of each gives SheetRename. A workbook with no
	''' record yet has all its sheets reported through SheetCopy here.
	''' </summary>
	Private Shared Sub CheckWorkbookChanges(ByVal wb As Excel.Workbook)
		Dim result As SheetChangeSets = GetSheetChangeSets(wb, wb.Name)

		'ブックのコピー時あたらしいブックのシートデータを確認してしまうため
		If Not result.Deleted.Count = 0 OrElse Not (result.Added.Count = 0) _
		Then
			' Nothing is raised when no sheet was added or deleted.
			If result.Deleted.Count = 0 Then
				RaiseEvent SheetCopy(wb, New SheetCopyEventArgs(wb, result.Added.ToArray))
			ElseIf result.Added.Count = 0 Then
				RaiseEvent SheetDelete(wb, New SheetDeleteEventArgs(wb, result.Deleted.ToArray))
			Else
				' With several changes on both sides, added sheets are announced one by one as
				' WorkbookNewSheet and the deletions then as one SheetDelete, unless every current
				' sheet is new, in which case nothing is raised. Example: record {A, B, C} and
				' live {A, D, E} give WorkbookNewSheet for D and E, then SheetDelete for B and C.
				If result.Deleted.Count = 1 AndAlso result.Added.Count = 1 Then
					RaiseEvent SheetRename(wb, New SheetRenameEventArgs(wb, result.Deleted(0), result.Added(0)))
				ElseIf result.Added.Count <> result.Current.Count Then
					' 標準のクリップボードコピートラップ
					For Each sn As String In result.Added
						' The sender is the sheet itself, matching the sender used for Excel's own
						' WorkbookNewSheet event.
						Dim shs As Object = wb.Sheets(sn)
						RaiseEvent WorkbookNewSheet(shs, New WorkbookNewSheetEventArgs(wb, shs))
					Next
					RaiseEvent SheetDelete(wb, New SheetDeleteEventArgs(wb, result.Deleted.ToArray))
				End If
			End If
		End If
	End Sub

End Class
End Namespace
