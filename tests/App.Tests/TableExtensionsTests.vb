Imports Microsoft.Office.Interop.Excel

Public Class TableExtensionsTests

    ''' <summary>A sheet with a table over A1:C3 (headers Id, Name, empty; a formula column).</summary>
    Private Shared Function NewTable(ByRef ws As Worksheet) As ListObject
        ' Each call starts its own Excel application and workbook; the sheet comes back through ws
        ' for range checks.
        ws = CType(New Application().Workbooks.Add().ActiveSheet, Worksheet)
        ' C1 is left empty, so Excel names that header Column3; C3 evaluates to A3*2 = 4.
        ws.Range("A1:C3").Value = New Object(,) {{"Id", "Name", Nothing}, {1, "a", "=A2*2"}, {2, "b", "=A3*2"}}
        Return ws.ListObjects.Add(XlListObjectSourceType.xlSrcRange, ws.Range("A1:C3"), , XlYesNoGuess.xlYes)
    End Function

    <Fact>
    Public Sub HeadersAreUniqueAndFormulaColumnsAreFoundByTheirFirstDataRow()
        Dim ws As Worksheet = Nothing
        Dim lo As ListObject = NewTable(ws)

        Assert.Equal({"Id", "Name", "Column3"}, lo.HeaderList())
        ' Only column C has a formula in its first data row (C2), so it is the formula column and
        ' DbHeaderSet leaves it out.
        Assert.Equal({"Column3"}, lo.GetFormulaColumnSet())
        Assert.Equal({"Id", "Name"}, lo.DbHeaderSet())
        ' The lowercase key name finds the header Name, in column 2.
        Assert.Equal(2, lo.GetColumnNumbersForFields()("name"))
        Assert.Equal("Column3", lo.ColumnName(ws.Range("C2")))
        Assert.Equal("ListObject(Book1, Sheet1, Table1)", lo.DebugName())
        Assert.Equal(4.0, ws.Range("C3").Value)
    End Sub

    <Fact>
    Public Sub HeaderAndDataRangeFollowsEmptyTablesTotalsAndInsertedRows()
        Dim ws As Worksheet = Nothing
        Dim lo As ListObject = NewTable(ws)
        Assert.Equal("$A$1:$C$3", lo.HeaderRowAndDataBodyRange().Address)

        ' Inserting sheet row 2 inside the table grows the table to row 4.
        ws.Rows("2:2").Insert()
        Assert.Equal("$A$1:$C$4", lo.HeaderRowAndDataBodyRange().Address)
        lo.ShowTotals = True
        ' With totals shown, the result has two areas, the header and the data body, and leaves
        ' out total row 5.
        Assert.Equal("$A$1:$C$1,$A$2:$C$4", lo.HeaderRowAndDataBodyRange().Address)
        lo.ShowTotals = False

        ' With no data rows left, only the header row is returned, though Excel keeps an insert
        ' row at row 2.
        lo.DataBodyRange.Delete()
        Assert.Null(lo.DataBodyRange)
        Assert.Equal("$A$2:$C$2", lo.InsertRowRange.Address)
        Assert.Equal("$A$1:$C$1", lo.HeaderRowAndDataBodyRange().Address)
        Assert.Equal(0, lo.ListRows.Count)
    End Sub

    <Fact>
    Public Sub RangeValuesComeAsOneBasedArraysAndASingleCellIsWrapped()
        Dim ws As Worksheet = Nothing
        NewTable(ws)

        ' The multi-cell range has lower bounds of 1, so many(2, 2) is B3, which holds b. The
        ' single cell is wrapped in an array read at (0, 0).
        Dim many As Object(,) = ws.Range("A2:B3").GetRangeValueArray()
        Dim one As Object(,) = ws.Range("B2").GetRangeValueArray()

        Assert.Equal({1, 1, "b"}, {many.GetLowerBound(0), many.GetLowerBound(1), many(2, 2)})
        Assert.Equal("a", one(0, 0))
    End Sub

    <Fact>
    Public Sub APivotTableIsFoundFromItsCellsAndLeadsBackToItsSourceTable()
        Dim ws As Worksheet = Nothing
        Dim lo As ListObject = NewTable(ws)
        Dim cache As PivotCache = CType(ws.Parent, Workbook).PivotCaches().Create(XlPivotTableSourceType.xlDatabase, lo.Name)
        cache.CreatePivotTable(ws.Range("F2"), "Pivot")

        Dim pt As PivotTable = ws.Range("F2").GetPivotTable()
        Assert.Equal("Pivot", pt.Name)
        ' A1 lies in the table, not the pivot, so no pivot is found.
        Assert.Null(ws.Range("A1").GetPivotTable())
        Assert.Same(lo, pt.BaseListObject())
        Assert.False(pt.HasQueryTable())
    End Sub

End Class
