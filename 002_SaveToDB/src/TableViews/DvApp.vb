Imports System.Runtime.InteropServices
Imports Galtario.Core
Imports Galtario.ExcelCore
Imports TableViews.Forms
Imports TableViews.Windows
Imports Excel = Microsoft.Office.Interop.Excel
Imports Office = Microsoft.Office.Core

Namespace TableViews
''' <summary>
''' The TableViews jobs the ribbon, the forms and the Excel events ask for: named views of tables
''' and pivot tables (kept by DvWorkbook), windows (DvWindowManager, DvWindowLayoutManager), the
''' calendar, the auto-filter row and the context menu.
''' </summary>
Friend NotInheritable Class DvApp
    Private Sub New()
    End Sub

    ''' <summary>The calendar opened by a double-click; Nothing when closed.</summary>
    Private Shared _Calendar As FormCalendar

    ''' <summary>Context menu items added by RightClick carry this tag prefix.</summary>
    Private Const ViewTagPrefix As String = "TableViews_View:"
    Private Const UrlTagPrefix As String = "TableViews_Url:"

#Region "    Views"

    Friend Shared Function GetViews(ByVal lo As DvListObject) As IList(Of String)
        If lo Is Nothing OrElse lo.IsNothing Then Return New List(Of String)
        Return lo.DvWorkbook.GetViews(lo)
    End Function

    Friend Shared Function GetViews(ByVal wb As Excel.Workbook, ByVal listName As String) As IList(Of String)
        Return DvApplication.GetDvWorkbook(wb).GetViews(listName)
    End Function

    Friend Shared Sub SetViews(ByVal wb As Excel.Workbook, ByVal listName As String, ByVal views As IList(Of String))
        DvApplication.GetDvWorkbook(wb).SetViews(listName, views)
    End Sub

    Friend Shared Sub DeleteView(ByVal wb As Excel.Workbook, ByVal listName As String, ByVal viewName As String)
        DvApplication.GetDvWorkbook(wb).DeleteView(listName, viewName)
    End Sub

    Friend Shared Sub RenameView(ByVal wb As Excel.Workbook, ByVal listName As String, ByVal oldName As String, ByVal newName As String)
        DvApplication.GetDvWorkbook(wb).RenameView(listName, oldName, newName)
    End Sub

    Friend Shared Function GetListNames(ByVal wb As Excel.Workbook) As IList(Of String)
        Return DvApplication.GetDvWorkbook(wb).GetListNames()
    End Function

    Friend Shared Sub SetListNames(ByVal wb As Excel.Workbook, ByVal list As IList(Of String))
        DvApplication.GetDvWorkbook(wb).SetListNames(list)
    End Sub

    Friend Shared Function GetListName(ByVal lo As DvListObject) As String
        If lo Is Nothing Then Return Nothing
        Return DvWorkbook.GetListName(lo)
    End Function

    Friend Shared Sub LoadView(ByVal lo As DvListObject, ByVal viewName As String)
        If lo Is Nothing OrElse lo.IsNothing Then Exit Sub
        lo.DvWorkbook.LoadView(lo, viewName)
    End Sub

    ''' <summary>
    ''' Saves the table's filter, sort and column settings under the view name. A view the edition
    ''' does not allow is reported and not saved.
    ''' </summary>
    Friend Shared Sub SaveView(ByVal lo As DvListObject, ByVal viewName As String)
        If lo Is Nothing OrElse lo.IsNothing Then Exit Sub
        Dim showMessage As Boolean = False
        lo.DvWorkbook.SaveView(lo, viewName, showMessage)
        If showMessage Then
            MsgBox(LocalizationManager.GetString("This edition saves up to 10 views of a pivot table."), MsgBoxStyle.Exclamation, "TableViews")
        End If
    End Sub

    Friend Shared Function GetLastView(ByVal lo As DvListObject) As String
        If lo Is Nothing OrElse lo.IsNothing Then Return Nothing
        Return lo.DvWorkbook.GetLastView(lo)
    End Function

    Friend Shared Sub SetLastView(ByVal lo As DvListObject, ByVal viewName As String)
        If lo Is Nothing OrElse lo.IsNothing Then Exit Sub
        lo.DvWorkbook.SetLastView(lo, viewName)
    End Sub

    Friend Shared Sub ReloadWorkbook(ByVal wb As Excel.Workbook)
        DvApplication.GetDvWorkbook(wb).Reload()
    End Sub

    Friend Shared Sub RenameListObject(ByVal lo As Excel.ListObject, ByVal oldName As String)
        Dim wb As Excel.Workbook = CType(CType(lo.Parent, Excel.Worksheet).Parent, Excel.Workbook)
        DvApplication.GetDvWorkbook(wb).ListObjectRename(oldName, lo.Name)
    End Sub

    Friend Shared Sub RemoveListObject(ByVal wb As Excel.Workbook, ByVal listObjectName As String)
        DvApplication.GetDvWorkbook(wb).ListObjectRemove(listObjectName)
    End Sub

#End Region

#Region "    Forms"

    ''' <summary>Asks for the name of a new view; False when cancelled.</summary>
    Friend Shared Function RunSaveAsForm(ByVal lo As DvListObject, ByRef viewName As String) As Boolean
        Using form As New FormSaveViewAs
            form.ViewNames = GetViews(lo)
            form.ViewName = viewName
            If form.ShowDialog() <> DialogResult.OK Then Return False
            viewName = form.ViewName
        End Using
        Return Not String.IsNullOrEmpty(viewName)
    End Function

    Friend Shared Sub RunFormTableViews(ByVal app As Excel.Application, ByVal lo As DvListObject)
        Dim wb As Excel.Workbook = If(lo Is Nothing OrElse lo.IsNothing, app.ActiveWorkbook, lo.Workbook)
        If wb Is Nothing Then Exit Sub
        Using form As New FormTableViews
            form.Workbook = wb
            form.ListObject = lo
            form.ShowDialog()
        End Using
    End Sub

    Friend Shared Sub RunFormRate()
        Using form As New FormDvRate
            form.ShowDialog()
        End Using
    End Sub

    Friend Shared Sub RunFormAbout()
        Using form As New FormDvAbout
            form.ShowDialog()
        End Using
    End Sub

    Friend Shared Sub RunFormRecommend()
        SaveToDB.ExcelApp.DbApp.RunFormRecommend()
    End Sub

    ''' <summary>Opens the product web page the key names.</summary>
    Friend Shared Sub RunWebpage(ByVal key As String)
        SaveToDB.DbWebPages.OpenWebPage(key)
    End Sub

#End Region

#Region "    Rows and windows"

    ''' <summary>
    ''' Inserts a copy of the table rows the selection covers, right above them, so the table grows
    ''' by that many rows.
    ''' </summary>
    Friend Shared Sub CopyAndInsertRows(ByVal selection As Object)
        Dim target As Excel.Range = TryCast(selection, Excel.Range)
        If target Is Nothing Then Exit Sub
        Dim lo As Excel.ListObject = target.ListObject
        If lo Is Nothing OrElse lo.DataBodyRange Is Nothing Then Exit Sub

        Dim app As Excel.Application = target.Application
        Dim rows As Excel.Range = app.Intersect(target.EntireRow, lo.DataBodyRange)
        If rows Is Nothing Then Exit Sub

        Dim formulas As Object = rows.Formula
        Dim address As String = rows.Address
        Dim enableEvents As Boolean = app.EnableEvents
        app.EnableEvents = False
        Try
            rows.Insert(Excel.XlInsertShiftDirection.xlShiftDown)
        Finally
            app.EnableEvents = enableEvents
        End Try
        ' The copies go into the cells the insert freed, above the original rows.
        target.Worksheet.Range(address).Formula = formulas
    End Sub

    ''' <summary>Opens a new window of the active workbook on the given side of the active one.</summary>
    Friend Shared Function AddWindow(ByVal app As Excel.Application, ByVal side As WindowSide) As Excel.Window
        Dim wb As Excel.Workbook = app.ActiveWorkbook
        Dim currentWindow As Excel.Window = app.ActiveWindow
        Dim newWindow As Excel.Window = wb.NewWindow()
        DvWindowManager.AddWindow(wb, currentWindow, newWindow, side)
        Return newWindow
    End Function

    Friend Shared Sub ArrangeWindows(ByVal app As Excel.Application)
        If app.ActiveWorkbook Is Nothing Then Exit Sub
        DvWindowManager.ArrangeWindows(app.ActiveWorkbook, app.ActiveWindow)
    End Sub

#End Region

#Region "    Cells"

    ''' <summary>
    ''' With the calendar option on, a double-click on a date cell opens the calendar, and the date
    ''' chosen there is written to the cell.
    ''' </summary>
    Friend Shared Sub DoubleClick(ByVal sh As Object, ByVal target As Excel.Range, ByRef cancel As Boolean)
        If Not DvOptions.ShowDoubleClickCalendar Then Exit Sub
        If target Is Nothing OrElse target.Count <> 1 Then Exit Sub
        If Not IsDateCell(target) Then Exit Sub

        CloseCalendar()
        _Calendar = New FormCalendar With {.Target = target}
        _Calendar.Show()
        cancel = True
    End Sub

    Private Shared Function IsDateCell(ByVal cell As Excel.Range) As Boolean
        Dim value As Object = cell.Value
        If TypeOf value Is Date Then Return True
        If value IsNot Nothing AndAlso Not TypeOf value Is Double Then Return False
        ' An empty or numeric cell is a date cell when its format shows days and years.
        Dim format As String = CStr(cell.NumberFormat).ToLowerInvariant()
        Return format.Contains("d") AndAlso format.Contains("y")
    End Function

    Friend Shared Sub CloseCalendar()
        If _Calendar Is Nothing Then Exit Sub
        _Calendar.Close()
        _Calendar.Dispose()
        _Calendar = Nothing
    End Sub

    ''' <summary>
    ''' With the auto-filter row option on, a value typed in the row right above a table's header
    ''' filters that column of the table; clearing it clears the column's filter.
    ''' </summary>
    Friend Shared Sub AutoFilter(ByVal ws As Excel.Worksheet, ByVal target As Excel.Range)
        If Not DvOptions.AutoFilterRow Then Exit Sub
        For Each lo As Excel.ListObject In ws.ListObjects
            Dim header As Excel.Range = lo.HeaderRowRange
            If header Is Nothing OrElse header.Row < 2 Then Continue For
            Dim filterRow As Excel.Range = ws.Application.Intersect(target, header.Offset(-1, 0))
            If filterRow Is Nothing Then Continue For

            For Each cell As Excel.Range In filterRow.Cells
                Dim field As Integer = cell.Column - header.Column + 1
                Dim value As Object = cell.Value
                If value Is Nothing OrElse CStr(value) = String.Empty Then
                    lo.Range.AutoFilter(field)
                Else
                    lo.Range.AutoFilter(field, "=" & CStr(value))
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Adds the TableViews items to the context menu Excel shows for the cell (of a table, a pivot
    ''' table or a plain cell): the views of the table under the cell, and Open URL for a cell
    ''' holding a web address.
    ''' </summary>
    Friend Shared Sub RightClick(ByVal sh As Object, ByVal target As Excel.Range, ByRef cancel As Boolean,
                                 ByVal handler As Office._CommandBarButtonEvents_ClickEventHandler)
        For Each name As String In {"Cell", "List Range Popup", "PivotTable Context Menu"}
            For Each ctl As Office.CommandBarControl In target.Application.CommandBars(name).Controls
                If ctl.Tag IsNot Nothing AndAlso ctl.Tag.StartsWith("TableViews_", StringComparison.Ordinal) Then ctl.Delete()
            Next
        Next
        Dim table As New DvListObject(target)
        Dim menu As Office.CommandBar = target.Application.CommandBars(If(table.ListObject IsNot Nothing, "List Range Popup", If(table.PivotTable IsNot Nothing, "PivotTable Context Menu", "Cell")))

        If DvOptions.ShowContextMenu Then
            Dim views As IList(Of String) = GetViews(table)
            Dim first As Boolean = True
            For Each view As String In views
                AddMenuButton(menu, view, ViewTagPrefix & view, first, handler)
                first = False
            Next
        End If

        If DvOptions.ShowUrlMenu AndAlso target.Count = 1 Then
            Dim text As String = CStr(target.Value)
            If text IsNot Nothing AndAlso (text.StartsWith("http://", StringComparison.OrdinalIgnoreCase) OrElse text.StartsWith("https://", StringComparison.OrdinalIgnoreCase)) Then
                AddMenuButton(menu, LocalizationManager.GetString("Open URL"), UrlTagPrefix & text, True, handler)
            End If
        End If
    End Sub

    Private Shared Sub AddMenuButton(ByVal menu As Office.CommandBar, ByVal caption As String, ByVal tag As String, ByVal beginGroup As Boolean,
                                     ByVal handler As Office._CommandBarButtonEvents_ClickEventHandler)
        Dim button As Office.CommandBarButton = CType(menu.Controls.Add(Office.MsoControlType.msoControlButton, , , , True), Office.CommandBarButton)
        button.Caption = caption
        button.Tag = tag
        button.BeginGroup = beginGroup
        AddHandler CType(button, Office._CommandBarButtonEvents_Event).Click, handler
    End Sub

    ''' <summary>Runs a TableViews context menu item; False for other items.</summary>
    Friend Shared Function ContextMenuButton_Click(ByVal ctrl As Office.CommandBarButton, ByRef cancelDefault As Boolean) As Boolean
        If cancelDefault OrElse ctrl.Tag Is Nothing Then Return False
        Dim app As Excel.Application = DvExcelEvents.DvRibbonUpdate.Application
        If ctrl.Tag.StartsWith(ViewTagPrefix, StringComparison.Ordinal) Then
            cancelDefault = True
            LoadView(New DvListObject(app.ActiveCell), ctrl.Tag.Substring(ViewTagPrefix.Length))
            Return True
        ElseIf ctrl.Tag.StartsWith(UrlTagPrefix, StringComparison.Ordinal) Then
            cancelDefault = True
            SaveToDB.ExcelApp.DbApp.StartProcess(ctrl.Tag.Substring(UrlTagPrefix.Length))
            Return False
        End If
        Return False
    End Function

#End Region

#Region "    Workbook, sheet and window events"

    Friend Shared Sub WindowActivate(ByVal wb As Excel.Workbook, ByVal wn As Excel.Window)
        If DvOptions.AutoActivateTableRelatedWindows Then
            DvApplication.GetDvWorkbook(wb).WindowLayoutManager.ManageLayoutWindows(wb, wn)
        End If
    End Sub

    Friend Shared Sub WindowResize(ByVal wb As Excel.Workbook, ByVal wn As Excel.Window)
        If DvOptions.AutoArrangeWindows Then DvWindowManager.ArrangeWindows(wb, wn)
    End Sub

    Friend Shared Sub WorkbookWindowMoveSize(ByVal app As Excel.Application)
        If DvOptions.AutoArrangeWindows Then ArrangeWindows(app)
    End Sub

    Friend Shared Sub AppWindowMoveSize(ByVal app As Excel.Application)
        DvWindowManager.ResizeAppWindows(app)
    End Sub

    ''' <summary>With the auto-open option on, remembers the file for the next start.</summary>
    Friend Shared Sub WorkbookOpen(ByVal wb As Excel.Workbook)
        DvApplication.WorkbookAdd(wb)
        If DvOptions.AutoOpenLastFile Then DvRegistry.SetValue("LastFile", wb.FullName)
    End Sub

    ''' <summary>
    ''' With the auto-open option on, the blank workbook Excel starts with is joined by the file
    ''' opened or saved last.
    ''' </summary>
    Friend Shared Sub WorkbookNew(ByVal wb As Excel.Workbook)
        DvApplication.WorkbookAdd(wb)
        If Not DvOptions.AutoOpenLastFile OrElse wb.Application.Workbooks.Count <> 1 Then Exit Sub
        Dim lastFile As String = CStr(DvRegistry.GetValue("LastFile", Nothing))
        If Not String.IsNullOrEmpty(lastFile) AndAlso IO.File.Exists(lastFile) Then wb.Application.Workbooks.Open(lastFile)
    End Sub

    Friend Shared Sub WorkbookClose(ByVal name As String)
        DvApplication.WorkbookRemove(name)
    End Sub

    ''' <summary>Keeps the window layouts in the workbook before it is saved.</summary>
    Friend Shared Sub WorkbookBeforeSave(ByVal wb As Excel.Workbook)
        With DvApplication.GetDvWorkbook(wb).WindowLayoutManager
            .SaveWindows(wb)
            .Save(wb)
        End With
    End Sub

    ''' <summary>With the auto-open option on, remembers the file saved (a new workbook has its file
    ''' only after the save) for the next start.</summary>
    Friend Shared Sub WorkbookAfterSave(ByVal wb As Excel.Workbook)
        If DvOptions.AutoOpenLastFile Then DvRegistry.SetValue("LastFile", wb.FullName)
    End Sub

    Friend Shared Sub WorkbookRename(ByVal wb As Excel.Workbook, ByVal oldName As String)
        DvApplication.WorkbookRename(wb, oldName)
    End Sub

    Friend Shared Sub WorkbookDeactivate(ByVal wb As Excel.Workbook)
        CloseCalendar()
    End Sub

    Friend Shared Sub WorkbookActivate(ByVal wb As Excel.Workbook)
        DvApplication.WorkbookAdd(wb)
    End Sub

    Friend Shared Sub SheetActivate(ByVal sh As Object)
        CloseCalendar()
        If Not DvOptions.AutoActivateTableRelatedWindows Then Exit Sub
        Dim wb As Excel.Workbook = ExcelFunctions.GetSheetWorkbook(sh)
        DvApplication.GetDvWorkbook(wb).WindowLayoutManager.LoadWindows(sh)
    End Sub

    Friend Shared Sub SheetDelete(ByVal wb As Excel.Workbook, ByVal deletedSheetNames As String())
        Dim dvWb As DvWorkbook = DvApplication.GetDvWorkbook(wb)
        For Each name As String In deletedSheetNames
            dvWb.SheetDelete(name)
        Next
        dvWb.WindowLayoutManager.SheetDelete(wb, deletedSheetNames)
    End Sub

    Friend Shared Sub SheetRename(ByVal wb As Excel.Workbook, ByVal oldName As String, ByVal newName As String)
        Dim dvWb As DvWorkbook = DvApplication.GetDvWorkbook(wb)
        dvWb.SheetRename(oldName, newName)
        dvWb.WindowLayoutManager.SheetRename(wb, oldName, newName)
    End Sub

#End Region

End Class
End Namespace
