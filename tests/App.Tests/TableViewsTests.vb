Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.Office.Interop.Excel
Imports SaveToDB
Imports TableViews
Imports TableViews.DvExcelEvents
Imports TableViews.Forms

''' <summary>
''' The TableViews jobs as a user meets them, with the add-in started as ThisAddIn starts it: the
''' ribbon's TableViews controls, the organizer's view operations, the calendar and the auto-filter
''' row. Each test opens its own workbook file, so no other test's workbook state is seen; the
''' add-in's start sets shared state, so the tests join the collection of the others that start it.
''' </summary>
<Collection("Database")>
Public Class TableViewsTests
    Implements IDisposable

    Private App As Microsoft.Office.Interop.Excel.Application
    Private AddIn As ThisAddIn

    Public Sub Dispose() Implements IDisposable.Dispose
        If AddIn Is Nothing Then Return
        For Each wb As Workbook In App.Workbooks.Cast(Of Workbook).ToArray()
            wb.Close(False)
        Next
        AddIn.OnShutdown()
    End Sub

    ''' <summary>A new workbook file with table Orders (Name, Qty, Day), its header on the given row.</summary>
    Private Shared Function TableFile(Optional headerRow As Integer = 1) As String
        Dim ws As Worksheet = CType(New Microsoft.Office.Interop.Excel.Application().Workbooks.Add().Worksheets(1), Worksheet)
        Dim rows As Object(,) = {{"Name", "Qty", "Day"}, {"a", 1.0, #1/3/2024#}, {"b", 2.0, #1/1/2024#}, {"c", 3.0, #1/4/2024#}, {"b", 4.0, #1/2/2024#}}
        Dim range As Range = ws.Cells(headerRow, 1).Resize(5, 3)
        range.Value = rows
        range.Columns(3).NumberFormat = "yyyy-mm-dd"
        ws.ListObjects.Add(XlListObjectSourceType.xlSrcRange, range, , XlYesNoGuess.xlYes).Name = "Orders"
        Dim file As String = Path.Combine(Path.GetTempPath(), "TableViews" & Guid.NewGuid().ToString("N") & ".xlsx")
        CType(ws.Parent, Workbook).SaveAs(file)
        Return file
    End Function

    ''' <summary>Starts Excel with the add-in and opens a table file.</summary>
    Private Function OpenTable(Optional headerRow As Integer = 1) As ListObject
        App = New Microsoft.Office.Interop.Excel.Application()
        AddIn = New ThisAddIn(App)
        AddIn.OnStartup()
        Return CType(App.Workbooks.Open(TableFile(headerRow)).Worksheets(1), Worksheet).ListObjects(1)
    End Function

    Private Shared Function Column(lo As ListObject, index As Integer) As Object()
        Return lo.ListColumns(index).DataBodyRange.Cells.Cast(Of Range).Select(Function(c) c.Value).ToArray()
    End Function

    Private Shared Function VisibleNames(lo As ListObject) As String()
        Return lo.ListColumns(1).DataBodyRange.Cells.Cast(Of Range).Where(Function(c) Not CBool(c.EntireRow.Hidden)).Select(Function(c) CStr(c.Value)).ToArray()
    End Function

    <Fact>
    Public Sub OptionCheckBoxShowsItsOptionAndAClickChangesIt()
        ' Reading the option first loads the stored options.
        If Not DvOptions.AutoFilterRow Then DvOptions.AutoFilterRow = True
        Dim output As New StringWriter()

        Dim failures As Integer = ExcelHost.Host.Run(New StringReader("ribbon" & vbLf & "click CheckBoxAutoFilterRow" & vbLf & "ribbon" & vbLf & "quit"), output)

        Assert.True(failures = 0, output.ToString())
        Dim shown As String() = Regex.Matches(output.ToString(), "CheckBoxAutoFilterRow ""[^""]*"" \[(.)\]").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToArray()
        Assert.Equal({"x", " "}, shown)
        Assert.False(DvOptions.AutoFilterRow)
    End Sub

    ''' <summary>The copies keep an error value (shown by its name) and dates, on which the calendar opens.</summary>
    <Fact>
    Public Sub CopyAndInsertRowsCopiesTheSelectedTableRows()
        DvOptions.ShowDoubleClickCalendar = True
        Dim output As New StringWriter()

        Dim failures As Integer = ExcelHost.Host.Run(New StringReader(String.Join(vbLf, "workbook open " & TableFile(), "type B3 =OptionCode(""AAPL"", ""2015-06-19"", ""CALL"", -1)",
                                                                                  "select B3:C4", "click ButtonCopyAndInsertRows3", "print", "doubleclick C3", "select A1", "quit")), output)

        Assert.True(failures = 0, output.ToString())
        Assert.Matches("(?m)^2\ta\t1\t.*\n3\tb\t#VALUE!\t.*\n4\tc\t3\t.*\n5\tb\t#VALUE!\t.*\n6\tc\t3\t.*\n7\tb\t4\t", output.ToString())
        Assert.Contains("table Orders A1:C7", output.ToString())
        Assert.Contains("double-click handled by the add-in", output.ToString())
    End Sub

    <Fact>
    Public Sub ViewBringsBackHiddenColumnFilterAndSortThatShowAllCleared()
        Dim lo As ListObject = OpenTable()
        Dim ribbon As RibbonTableViews = AddIn.Ribbon
        lo.ListColumns(2).Range.EntireColumn.Hidden = True
        lo.Range.AutoFilter(1, "b")
        lo.Sort.SortFields.Add(lo.ListColumns(3).Range, , XlSortOrder.xlDescending)
        lo.Sort.Apply()
        ' The ribbon's Save asks for the view's name in a modal dialog.
        DvApp.SaveView(New DvListObject(lo), "Late b")

        ribbon.ButtonShowAll.DoClick()
        Assert.False(CBool(lo.ListColumns(2).Range.EntireColumn.Hidden))
        Assert.Equal({"c", "a", "b", "b"}, VisibleNames(lo))
        lo.Sort.SortFields.Clear()
        lo.Sort.SortFields.Add(lo.ListColumns(2).Range, , XlSortOrder.xlAscending)
        lo.Sort.Apply()

        ribbon.DropDownTableView.DoSelectionChanged(ribbon.DropDownTableView.Items.FindIndex(Function(i) i.Label = "Late b"))
        Assert.True(CBool(lo.ListColumns(2).Range.EntireColumn.Hidden))
        Assert.Equal({"b", "b"}, VisibleNames(lo))
        Assert.Equal({3.0, 1.0, 4.0, 2.0}, Column(lo, 2))
    End Sub

    ''' <summary>A pivot of Orders (a row per name, the sum of qty at F2) saved as a view with b hidden: choosing
    ''' the view after b was shown again hides b, and the grand total leaves b's 6 out.</summary>
    <Fact>
    Public Sub PivotViewBringsBackAHiddenItemAndTheGrandTotalWithoutIt()
        Dim lo As ListObject = OpenTable()
        Dim ws As Worksheet = CType(lo.Parent, Worksheet)
        Dim pt As PivotTable = CType(ws.Parent, Workbook).PivotCaches().Create(XlPivotTableSourceType.xlDatabase, "Orders").CreatePivotTable(ws.Range("F2"))
        Dim name As PivotField = CType(pt.PivotFields("Name"), PivotField)
        name.Orientation = XlPivotFieldOrientation.xlRowField
        pt.AddDataField(pt.PivotFields("Qty"))
        CType(name.PivotItems("b"), PivotItem).Visible = False
        DvApp.SaveView(New DvListObject(pt), "No b")
        CType(name.PivotItems("b"), PivotItem).Visible = True
        ws.Range("G3").Select()

        Dim ribbon As RibbonTableViews = AddIn.Ribbon
        ribbon.DropDownTableView.DoSelectionChanged(ribbon.DropDownTableView.Items.FindIndex(Function(i) i.Label = "No b"))

        Assert.Equal({"Row Labels", "Sum of Qty", "a", "1", "c", "3", "Grand Total", "4"}, ws.Range("F2:G5").Cells.Cast(Of Range).Select(Function(c) CStr(c.Text)))
    End Sub

    <Fact>
    Public Sub ViewsRenamedReorderedAndDeletedAsTheOrganizerDoesShowInTheContextMenu()
        Dim lo As ListObject = OpenTable()
        DvOptions.ShowContextMenu = True
        Dim wb As Workbook = CType(lo.Parent, Worksheet).Parent
        Dim table As New DvListObject(lo)
        lo.ListColumns(2).Range.EntireColumn.Hidden = True
        DvApp.SaveView(table, "A")
        lo.ListColumns(2).Range.EntireColumn.Hidden = False
        DvApp.SaveView(table, "B")
        DvApp.SaveView(table, "C")
        Dim listName As String = DvApp.GetListName(table)
        Dim views As IList(Of String) = DvApp.GetViews(wb, listName)

        ' As FormTableViews' Rename, Up and Delete buttons do.
        DvApp.RenameView(wb, listName, "A", "A2")
        views(0) = "A2"
        DvApp.SetViews(wb, listName, views)
        views.Remove("C")
        views.Insert(1, "C")
        DvApp.SetViews(wb, listName, views)
        views.Remove("B")
        DvApp.DeleteView(wb, listName, "B")
        DvApp.SetViews(wb, listName, views)

        DvApp.ReloadWorkbook(wb)
        Assert.Equal({listName}, DvApp.GetListNames(wb))
        ' The table's context menu lists the views; choosing one loads it.
        lo.DataBodyRange.Cells(1, 1).Select()
        App.RaiseSheetBeforeRightClick(lo.Parent, lo.DataBodyRange.Cells(1, 1))
        Dim items = App.CommandBars("List Range Popup").Controls.Cast(Of Microsoft.Office.Core.CommandBarControl).Where(Function(c) If(c.Tag, "").StartsWith("TableViews_View:")).ToList()
        Assert.Equal({"A2", "C"}, items.Select(Function(c) c.Caption))
        items(0).Execute()
        Assert.True(CBool(lo.ListColumns(2).Range.EntireColumn.Hidden))
    End Sub

    <Fact>
    Public Sub OrganizerDeletesTheLastViewAndStaysOpen()
        Dim lo As ListObject = OpenTable()
        Dim table As New DvListObject(lo)
        For Each name In {"A", "B", "C"}
            DvApp.SaveView(table, name)
        Next
        Using form As New FormTableViews With {.Workbook = CType(lo.Parent, Worksheet).Parent, .ListObject = table}
            form.Show()
            form.ListBoxViews.SelectedIndex = 2

            form.ButtonDelete.PerformClick()
            Assert.Equal({"A", "B"}, form.ListBoxViews.Items.Cast(Of String))
            Assert.Equal("B", form.ListBoxViews.SelectedItem)
        End Using
    End Sub

    <Fact>
    Public Sub AddWindowSplitsTheActiveWindowAndArrangeKeepsThemApart()
        Dim lo As ListObject = OpenTable()
        Dim wb As Workbook = CType(lo.Parent, Worksheet).Parent
        Dim ribbon As RibbonTableViews = AddIn.Ribbon
        Dim first As Window = wb.Windows(1)
        first.WindowState = XlWindowState.xlNormal

        ribbon.ButtonAddWindowRight.DoClick()
        Dim second As Window = wb.Windows(2)
        Assert.Equal(first.Top, second.Top)
        Assert.True(second.Left >= first.Left + first.Width)

        second.Left = first.Left + first.Width / 2
        ribbon.ButtonArrangeWindows.DoClick()
        Assert.True(second.Left >= first.Left + first.Width)
    End Sub

    <Fact>
    Public Sub CalendarOpensOnDoubleClickOfADateCellAndClosesOnAMove()
        Dim lo As ListObject = OpenTable()
        DvOptions.ShowDoubleClickCalendar = True
        Dim cell As Range = lo.ListColumns(3).DataBodyRange.Cells(2)

        Assert.False(App.RaiseSheetBeforeDoubleClick(lo.Parent, lo.ListColumns(1).DataBodyRange.Cells(2)))
        Assert.True(App.RaiseSheetBeforeDoubleClick(lo.Parent, cell))
        Assert.Equal(#1/1/2024#, System.Windows.Forms.Application.OpenForms.OfType(Of FormCalendar).Single().CellDate)

        cell.Offset(1, 0).Select()
        Assert.Empty(System.Windows.Forms.Application.OpenForms.OfType(Of FormCalendar))
    End Sub

    <Fact>
    Public Sub AutoFilterRowFiltersTheTable()
        Dim lo As ListObject = OpenTable(headerRow:=2)
        DvOptions.AutoFilterRow = True
        Dim ws As Worksheet = lo.Parent

        App.TypeValue(ws.Range("A1"), "b")
        Assert.Equal({"b", "b"}, VisibleNames(lo))

        App.TypeValue(ws.Range("A1"), "")
        Assert.Equal({"a", "b", "c", "b"}, VisibleNames(lo))
    End Sub

    ''' <summary>The object of a query table's command, keyed for its views, is the whole name.</summary>
    <Theory>
    <InlineData("SELECT * FROM dbo.Orders", "dbo.Orders")>
    <InlineData("SELECT *" & vbLf & "FROM dbo.Orders", "dbo.Orders")>
    <InlineData("BEGIN dbo.SendReport END", "dbo.SendReport")>
    Public Sub QueryObjectIsTheWholeObjectName(commandText As String, expected As String)
        Assert.Equal(expected, DvWorkbook.GetQueryObject(commandText))
    End Sub

    ''' <summary>Three windows, each in its own column: the active one covers the first two columns of
    ''' the top row, and both others are in the row below, the last one in the last column. Arrange
    ''' keeps them apart.</summary>
    <Fact>
    Public Sub ArrangeKeepsAWindowInTheLastColumnBelowTheActiveOne()
        Dim lo As ListObject = OpenTable()
        Dim wb As Workbook = CType(lo.Parent, Worksheet).Parent
        App.EnableEvents = False
        Dim first As Window = wb.Windows(1)
        Dim second As Window = wb.NewWindow()
        Dim third As Window = wb.NewWindow()
        For Each w In {first, second, third}
            w.WindowState = XlWindowState.xlNormal
        Next
        first.Left = 1 : first.Top = 1 : first.Width = 700 : first.Height = 500
        second.Left = 300 : second.Top = 300 : second.Width = 200 : second.Height = 200
        third.Left = 600 : third.Top = 300 : third.Width = 300 : third.Height = 200
        App.EnableEvents = True

        AddIn.Ribbon.ButtonArrangeWindows.DoClick()

        Assert.True(third.Left >= second.Left + second.Width)
    End Sub

End Class
