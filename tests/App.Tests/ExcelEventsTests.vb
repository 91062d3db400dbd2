Imports Galtario.ExcelEvents
Imports Microsoft.Office.Interop.Excel

''' <summary>ExcelEvents keeps shared state, so its cases run in one class, each with its own saved workbooks.</summary>
Public Class ExcelEventsTests

    Private ReadOnly Log As New List(Of String)

    Private Shared Function SavedWorkbook(app As Application) As Workbook
        Dim wb As Workbook = app.Workbooks.Add()
        wb.SaveAs(IO.Path.Combine(IO.Path.GetTempPath(), "events_" & Guid.NewGuid().ToString("N") & ".xlsx"))
        Return wb
    End Function

    Private Sub OnOpen(sender As Object, e As WorkbookOpenEventArgs)
        Log.Add("Open " & e.Wb.Name)
    End Sub

    Private Sub OnNew(sender As Object, e As WorkbookNewEventArgs)
        Log.Add("New " & e.Wb.Name)
    End Sub

    Private Sub OnActivate(sender As Object, e As WorkbookActivateEventArgs)
        Log.Add("Activate " & e.Wb.Name)
    End Sub

    Private Sub OnDeactivate(sender As Object, e As WorkbookDeactivateEventArgs)
        Log.Add("Deactivate " & e.Wb.Name)
    End Sub

    Private Sub OnClose(sender As Object, e As WorkbookCloseEventArgs)
        Log.Add("Close " & e.Name)
    End Sub

    Private Sub OnRename(sender As Object, e As SheetRenameEventArgs)
        Log.Add("SheetRename " & e.SourceSheetName & ">" & e.NewSheetName)
    End Sub

    Private Sub OnCopy(sender As Object, e As SheetCopyEventArgs)
        Log.Add("SheetCopy " & String.Join(",", e.NewSheetNames()))
    End Sub

    Private Sub OnDelete(sender As Object, e As SheetDeleteEventArgs)
        Log.Add("SheetDelete " & String.Join(",", e.DeletedSheetNames()))
    End Sub

    <Fact>
    Public Sub StartupReplaysOpenForSavedBooksAndNewForUnsavedOnesAndCatchesLaterSheetAndCloseChanges()
        AddHandler ExcelEvents.WorkbookOpen, AddressOf OnOpen
        AddHandler ExcelEvents.WorkbookNew, AddressOf OnNew
        AddHandler ExcelEvents.WorkbookActivate, AddressOf OnActivate
        AddHandler ExcelEvents.WorkbookDeactivate, AddressOf OnDeactivate
        AddHandler ExcelEvents.WorkbookClose, AddressOf OnClose
        AddHandler ExcelEvents.SheetRename, AddressOf OnRename
        AddHandler ExcelEvents.SheetCopy, AddressOf OnCopy
        AddHandler ExcelEvents.SheetDelete, AddressOf OnDelete
        Try
            Dim app As New Application()
            Dim saved As Workbook = SavedWorkbook(app)
            Dim fresh As Workbook = app.Workbooks.Add()
            ExcelEvents.LoadWorkbooksAtStartup(app)
            Assert.Equal({"Open " & saved.Name, "Deactivate " & saved.Name, "New Book2", "Activate Book2"}, Log)
            Assert.True(ExcelEvents.SheetExists(saved, "Sheet1"))

            Log.Clear()
            Dim ws As Worksheet = CType(saved.Sheets(1), Worksheet)
            ws.Name = "Data"
            ExcelEvents.CheckSheet(ws)
            ws.Copy(After:=ws)
            ExcelEvents.CheckSheet(saved.Sheets(2))
            CType(saved.Sheets(2), Worksheet).Delete()
            ExcelEvents.CheckSheet(ws)
            Assert.Equal({"SheetRename Sheet1>Data", "SheetCopy Data (2)", "SheetDelete Data (2)"}, Log)

            Log.Clear()
            fresh.Close()
            ExcelEvents.LoadWorkbooksAtStartup(app)
            Assert.Equal({"Close " & saved.Name, "Open " & saved.Name}, Log)
        Finally
            RemoveHandler ExcelEvents.WorkbookOpen, AddressOf OnOpen
            RemoveHandler ExcelEvents.WorkbookNew, AddressOf OnNew
            RemoveHandler ExcelEvents.WorkbookActivate, AddressOf OnActivate
            RemoveHandler ExcelEvents.WorkbookDeactivate, AddressOf OnDeactivate
            RemoveHandler ExcelEvents.WorkbookClose, AddressOf OnClose
            RemoveHandler ExcelEvents.SheetRename, AddressOf OnRename
            RemoveHandler ExcelEvents.SheetCopy, AddressOf OnCopy
            RemoveHandler ExcelEvents.SheetDelete, AddressOf OnDelete
        End Try
    End Sub

End Class
