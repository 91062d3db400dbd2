Imports Galtario.ExcelEvents
Imports Microsoft.Office.Interop.Excel

''' <summary>ExcelEvents keeps shared state, so its cases run in one class, each with its own saved workbooks.</summary>
Public Class ExcelEventsTests

    ''' <summary>
    ''' Checks that ExcelEvents reports workbooks already open at startup and later sheet and close
    ''' changes, through its shared events. Each test adds Record to those events, runs Excel steps,
    ''' compares the lines in Log with the expected order, and removes the handlers in Finally. Log
    ''' belongs to the instance, and xUnit creates a new instance for each test.
    ''' </summary>
    Private ReadOnly Log As New List(Of String)

    ''' <summary>
    ''' The file is kept, unlike DataTestWorkbook.AddSaved, so the workbook has a path; the startup
    ''' assertions expect such a book to be reported as opened rather than new.
    ''' </summary>
    Private Shared Function SavedWorkbook(app As Application) As Workbook
        Dim wb As Workbook = app.Workbooks.Add()
        wb.SaveAs(IO.Path.Combine(IO.Path.GetTempPath(), "events_" & Guid.NewGuid().ToString("N") & ".xlsx"))
        Return wb
    End Function

    ''' <summary>Logs "WorkbookOpen book", "SheetRename old>new" and the like.</summary>
    Private Sub Record(sender As Object, e As EventArgs)
        Dim detail As String
        If TypeOf e Is ActiveWorkbookEventArgs Then
            detail = CType(e, ActiveWorkbookEventArgs).Wb.Name
        ElseIf TypeOf e Is WorkbookCloseEventArgs Then
            detail = CType(e, WorkbookCloseEventArgs).Name
        ElseIf TypeOf e Is SheetRenameEventArgs Then
            detail = CType(e, SheetRenameEventArgs).SourceSheetName & ">" & CType(e, SheetRenameEventArgs).NewSheetName
        ElseIf TypeOf e Is SheetCopyEventArgs Then
            detail = String.Join(",", CType(e, SheetCopyEventArgs).NewSheetNames())
        Else
            detail = String.Join(",", CType(e, SheetDeleteEventArgs).DeletedSheetNames())
        End If
        ' The prefix is the type name without "EventArgs", so SheetRenameEventArgs with Sheet1
        ' renamed to Data logs "SheetRename Sheet1>Data".
        Log.Add(e.GetType().Name.Replace("EventArgs", "") & " " & detail)
    End Sub

    <Fact>
    Public Sub StartupReplaysOpenForSavedBooksAndNewForUnsavedOnesAndCatchesLaterSheetAndCloseChanges()
        AddHandler ExcelEvents.WorkbookOpen, AddressOf Record
        AddHandler ExcelEvents.WorkbookNew, AddressOf Record
        AddHandler ExcelEvents.WorkbookActivate, AddressOf Record
        AddHandler ExcelEvents.WorkbookDeactivate, AddressOf Record
        AddHandler ExcelEvents.WorkbookClose, AddressOf Record
        AddHandler ExcelEvents.SheetRename, AddressOf Record
        AddHandler ExcelEvents.SheetCopy, AddressOf Record
        AddHandler ExcelEvents.SheetDelete, AddressOf Record
        Try
            Dim app As New Application()
            Dim saved As Workbook = SavedWorkbook(app)
            Dim fresh As Workbook = app.Workbooks.Add()
            ExcelEvents.LoadWorkbooksAtStartup(app)
            ' The saved book comes first as opened, then deactivated; fresh, unsaved and added
            ' last, comes as new Book2 and is activated.
            Assert.Equal({"WorkbookOpen " & saved.Name, "WorkbookDeactivate " & saved.Name, "WorkbookNew Book2", "WorkbookActivate Book2"}, Log)
            Assert.True(ExcelEvents.SheetExists(saved, "Sheet1"))

            Log.Clear()
            Dim ws As Worksheet = CType(saved.Sheets(1), Worksheet)
            ws.Name = "Data"
            ' Every sheet change here is followed by a CheckSheet call before the next step, and
            ' the Log assertion expects exactly one event per change.
            ExcelEvents.CheckSheet(ws)
            ws.Copy(After:=ws)
            ' Excel names the copy of Data "Data (2)", which is the name the copy and delete lines
            ' expect.
            ExcelEvents.CheckSheet(saved.Sheets(2))
            CType(saved.Sheets(2), Worksheet).Delete()
            ' The copy is gone, so the deletion is checked through the sheet that remains.
            ExcelEvents.CheckSheet(ws)
            Assert.Equal({"SheetRename Sheet1>Data", "SheetCopy Data (2)", "SheetDelete Data (2)"}, Log)

            Log.Clear()
            fresh.Close()
            ExcelEvents.LoadWorkbooksAtStartup(app)
            ' Once fresh is closed, the second startup pass is expected to log saved as closed and
            ' then opened again, with no line for fresh.
            Assert.Equal({"WorkbookClose " & saved.Name, "WorkbookOpen " & saved.Name}, Log)
        Finally
            ' The events are shared, so leaving Record attached would keep adding this instance's
            ' log lines during later tests.
            RemoveHandler ExcelEvents.WorkbookOpen, AddressOf Record
            RemoveHandler ExcelEvents.WorkbookNew, AddressOf Record
            RemoveHandler ExcelEvents.WorkbookActivate, AddressOf Record
            RemoveHandler ExcelEvents.WorkbookDeactivate, AddressOf Record
            RemoveHandler ExcelEvents.WorkbookClose, AddressOf Record
            RemoveHandler ExcelEvents.SheetRename, AddressOf Record
            RemoveHandler ExcelEvents.SheetCopy, AddressOf Record
            RemoveHandler ExcelEvents.SheetDelete, AddressOf Record
        End Try
    End Sub

    <Fact>
    Public Sub ASheetRenamedOnlyInLetterCaseStaysTracked()
        AddHandler ExcelEvents.SheetRename, AddressOf Record
        AddHandler ExcelEvents.SheetCopy, AddressOf Record
        Try
            Dim app As New Application()
            Dim wb As Workbook = SavedWorkbook(app)
            ExcelEvents.LoadWorkbooksAtStartup(app)
            Dim ws As Worksheet = CType(wb.Sheets(1), Worksheet)
            ws.Name = "SHEET1"
            ExcelEvents.CheckSheet(ws)
            ws.Copy(After:=ws)
            ExcelEvents.CheckSheet(wb.Sheets(2))
            ' The rename to "SHEET1" differs only in letter case and is expected to log nothing,
            ' yet the copy is reported under the new name.
            Assert.Equal({"SheetCopy SHEET1 (2)"}, Log)
        Finally
            RemoveHandler ExcelEvents.SheetRename, AddressOf Record
            RemoveHandler ExcelEvents.SheetCopy, AddressOf Record
        End Try
    End Sub

End Class
