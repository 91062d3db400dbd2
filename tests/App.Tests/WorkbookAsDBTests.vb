Imports Galtario.ExcelStorage
Imports Microsoft.Office.Interop.Excel

Public Class WorkbookAsDBTests

    ''' <summary>
    ''' Name of the storage sheet that every test passes to WorkbookAsDB. The first two tests check
    ''' that this sheet ends up very hidden.
    ''' </summary>
    Private Const DataSheet As String = "SaveToDB_Data"

    ''' <summary>
    ''' Each test gets a fresh workbook from a new Excel Application, with the data sheet already
    ''' inserted, so saved lists do not carry over between tests.
    ''' </summary>
    Private Shared Function NewWorkbook() As Workbook
        Dim wb As Workbook = New Application().Workbooks.Add()
        WorkbookAsDB.InsertSheet(wb, DataSheet)
        Return wb
    End Function

    <Fact>
    Public Sub ListsKeepTheirBlocksInTheVeryHiddenSheetWhenAnotherListGrowsOrGoes()
        ' Saving B after A, then growing A from two rows to four, must not overwrite B's block.
        ' Loaded arrays are 1-based, so upper bounds {4, 2} mean four rows of two columns.
        Dim wb As Workbook = NewWorkbook()
        WorkbookAsDB.SaveArray(wb, DataSheet, "A", New Object(,) {{"x", 1}, {"y", 2}})
        WorkbookAsDB.SaveArray(wb, DataSheet, "B", New Object(,) {{"keep", 3}})
        WorkbookAsDB.SaveArray(wb, DataSheet, "A", New Object(,) {{"p", 1}, {"q", 2}, {"r", 3}, {"s", 4}})

        Assert.Equal(XlSheetVisibility.xlSheetVeryHidden, CType(wb.Sheets(DataSheet), Worksheet).Visible)
        ' Saving must leave the user's first sheet active rather than switching to the data sheet.
        Assert.Equal("Sheet1", CType(wb.ActiveSheet, Worksheet).Name)
        Dim a As Object(,) = WorkbookAsDB.LoadArray(wb, DataSheet, "A")
        Assert.Equal({4, 2}, {a.GetUpperBound(0), a.GetUpperBound(1)})
        Assert.Equal("s", a(4, 1))
        ' The value is saved as an Integer but comes back as the Double 4.0.
        Assert.Equal(4.0, a(4, 2))
        Assert.Equal("keep", WorkbookAsDB.LoadArray(wb, DataSheet, "B")(1, 1))

        ' Clearing A must leave B readable, shown by B's second column still holding 3.0.
        WorkbookAsDB.ClearData(wb, DataSheet, "A")
        Assert.False(WorkbookAsDB.HasData(wb, DataSheet, "A"))
        Assert.Equal(3.0, WorkbookAsDB.LoadArray(wb, DataSheet, "B")(1, 2))
    End Sub

    <Fact>
    Public Sub SavedListsAndTheirHiddenSheetComeBackWhenTheWorkbookIsReopened()
        Dim wb As Workbook = NewWorkbook()
        ' "007" is saved with no text format here, so after reopening it reads back as the number
        ' 7.0, while the date comes back as a Date.
        WorkbookAsDB.SaveArray(wb, DataSheet, "A", New Object(,) {{"007", Date.Today}})
        ' The GUID gives each run its own temp file, so runs do not collide on the same path.
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), "wbdb_" & Guid.NewGuid().ToString("N") & ".xlsx")
        wb.SaveAs(file)
        wb.Close()

        ' The workbook is reopened through the same Application that held the closed one.
        Dim reopened As Workbook = wb.Application.Workbooks.Open(file)

        Assert.Equal(XlSheetVisibility.xlSheetVeryHidden, CType(reopened.Sheets(DataSheet), Worksheet).Visible)
        Dim a As Object(,) = WorkbookAsDB.LoadArray(reopened, DataSheet, "A")
        Assert.Equal({7.0, Date.Today}, {a(1, 1), a(1, 2)})
        ' Deleting the data sheet leaves only the workbook's own sheet, so the count drops to 1.
        WorkbookAsDB.DeleteSheet(reopened, DataSheet)
        Assert.Equal(1, reopened.Sheets.Count)
    End Sub

    <Fact>
    Public Sub ChangeListNameRenamesTheMarkersSoTheListLoadsUnderItsNewName()
        Dim wb As Workbook = NewWorkbook()
        ' A one-dimensional array is stored as a single column, so "b" later loads at (2, 1).
        WorkbookAsDB.SaveArray(wb, DataSheet, "Orders", New Object() {"a", "b"})
        WorkbookAsDB.SaveArray(wb, DataSheet, "Other", New Object() {"c"})

        WorkbookAsDB.ChangeListName(wb, DataSheet, "Orders", "Sales")

        ' An empty filter lists every name in saved order. The renamed list keeps the first place,
        ' and a partial name finds it.
        Assert.Equal({"Sales", "Other"}, WorkbookAsDB.GetListNameList(wb, DataSheet, ""))
        Assert.Equal("Sales", WorkbookAsDB.FindFirstListName(wb, DataSheet, "Sal"))
        Assert.Equal("b", WorkbookAsDB.LoadArray(wb, DataSheet, "Sales")(2, 1))
        ' After the rename, the old name no longer loads and yields Nothing.
        Assert.Null(WorkbookAsDB.LoadArray(wb, DataSheet, "Orders"))
    End Sub

    <Fact>
    Public Sub AMarkerWithoutItsPartnerIsRenamedAndTheListCountsAsMissing()
        Dim wb As Workbook = NewWorkbook()
        Dim ws As Worksheet = CType(wb.Sheets(DataSheet), Worksheet)
        ' A start marker is written by hand, with no matching end marker after it.
        ws.Range("A5").Value = "Start Lost"

        Assert.False(WorkbookAsDB.HasData(wb, DataSheet, "Lost"))
        Dim startRow, endRow As Integer
        ' The unpaired list is reported as start 0 and end -1. The orphan marker's text is
        ' rewritten so it is no longer read as a list start.
        WorkbookAsDB.FindOldData(ws, "Lost", startRow, endRow)

        Assert.Equal({0, -1}, {startRow, endRow})
        Assert.Equal("Start Lost without the end!!!", ws.Range("A5").Value)
    End Sub

    <Fact>
    Public Sub TextColumnsKeepNumberLikeTextOnTheFirstSaveOfAList()
        Dim wb As Workbook = NewWorkbook()
        Dim ws As Worksheet = CType(wb.Worksheets(1), Worksheet)
        ' Column B is formatted as text before the values go in, so "007" stays text in the source
        ' range.
        ws.Range("B2:B3").NumberFormat = "@"
        ws.Range("A1:B3").Value = New Object(,) {{"id", "code"}, {1, "007"}, {2, "x"}}

        ' The set names the header "code" as a text column. On this first save of "L", the stored
        ' value must stay "007" instead of becoming 7.
        WorkbookAsDB.SaveDbRange(wb, DataSheet, "L", ws.Range("A1:B3"), New HashSet(Of String) From {"code"})

        Assert.Equal("007", WorkbookAsDB.LoadArray(wb, DataSheet, "L")(2, 2))
    End Sub

End Class
