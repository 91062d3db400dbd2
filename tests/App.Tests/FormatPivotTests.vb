Imports System.IO
Imports Microsoft.Office.Interop.Excel
Imports SaveToDB

''' <summary>
''' Table formats, pivot tables, merge and SQL debug as a user meets them, with the add-in started as
''' ThisAddIn starts it (or as ExcelHost starts it): tables of fp_items (PostgreSQL), of a text file or of JSON,
''' the ribbon's buttons, double-click, typing, the context menu and the automation object.
''' </summary>
<Collection("Database")>
Public Class FormatPivotTests
    Implements IDisposable

    Private Shared ReadOnly Host As String = If(Environment.GetEnvironmentVariable("SAVETODB_TEST_HOST"), "127.0.0.1")
    Private Shared ReadOnly ConnectionText As String = "ODBC;DRIVER={PostgreSQL Unicode};SERVER=" & Host & ";PORT=5432;DATABASE=savetodb;UID=savetodb;PWD=savetodb;"

    Shared Sub New()
        ' As DbApp.Startup wires them.
        DbConnectedObjectInfo.StorageLoadFields = AddressOf DbSaver.LoadFields
        DbConnectedObjectInfo.StorageLoadParameters = AddressOf DbSaver.LoadParameters
        Query(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Sql", "postgresql.sql")))
    End Sub

    Private ReadOnly App As New Application()
    Private ReadOnly CsvFile As String = Path.Combine(Path.GetTempPath(), "fp-" & Guid.NewGuid().ToString("N") & ".csv")
    Private AddIn As ThisAddIn

    ''' <summary>fp_items with apple 1 and pear 2, and no saved format.</summary>
    Public Sub New()
        Query("DROP TABLE IF EXISTS fp_items; CREATE TABLE fp_items (id serial PRIMARY KEY, name varchar(20) NOT NULL, qty int);" &
              "INSERT INTO fp_items (name, qty) VALUES ('apple', 1), ('pear', 2); DELETE FROM xls.formats WHERE TABLE_NAME = 'fp_items'")
        DbLoader.ClearCache()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(CsvFile)
        If AddIn Is Nothing Then Return
        For Each wb As Workbook In App.Workbooks.Cast(Of Workbook).ToArray()
            wb.Close(False)
        Next
        AddIn.OnShutdown()
    End Sub

    Private Shared Function Query(sql As String) As Object
        Return WizardTests.Execute("PostgreSQL Unicode", sql)
    End Function

    ''' <summary>The first sheet of a new workbook that has the add-in (started) enabled.</summary>
    Private Function NewSheet() As Worksheet
        If AddIn Is Nothing Then
            AddIn = New ThisAddIn(App)
            AddIn.OnStartup()
        End If
        Dim wb = DataTestWorkbook.AddSaved(App)
        DbSheets.Insert(wb)
        Return CType(wb.Worksheets(1), Worksheet)
    End Function

    ''' <summary>Inserts at B2 of a new sheet, as a macro does, a table of the file (TEXT) or of fp_items (TABLE).</summary>
    Private Function InsertTable(objectType As String) As ListObject
        Dim ws = NewSheet()
        Dim utilities = CType(AddIn.GetAutomationObject(), AddInUtilities)
        Dim isText = objectType = "TEXT"
        Assert.True(utilities.InsertConnectedListObject(ws.Range("B2"), If(isText, CsvFile, ConnectionText), If(isText, CsvFile, "public.fp_items"), objectType), utilities.LastResultMessage)
        Return ws.ListObjects(1)
    End Function

    Private Shared Function Texts(cells As Range, Optional visibleOnly As Boolean = False) As String()
        Return cells.Cells.Cast(Of Range).Where(Function(c) Not visibleOnly OrElse Not CBool(c.EntireRow.Hidden)).Select(Function(c) CStr(c.Value)).ToArray()
    End Function

    ''' <summary>
    ''' A text file's table is built again on reload: the add-in saves its format before and
    ''' restores it after, with the new data (Apple's 1 is now 5) sorted and filtered again.
    ''' </summary>
    <Fact>
    Public Sub FormatsOfATableBuiltAgainSurviveAReload()
        File.WriteAllLines(CsvFile, {"ID;Name;Qty", "1;Apple;1", "2;Pear;2", "3;Pear;3"})
        Dim lo = InsertTable("TEXT")
        Dim qty = lo.ListColumns("Qty").DataBodyRange
        qty.NumberFormat = "0.00"
        qty.ColumnWidth = 20
        qty.FormatConditions.Add(XlFormatConditionType.xlCellValue, XlFormatConditionOperator.xlGreater, "=1")
        qty.Validation.Add(XlDVType.xlValidateWholeNumber, XlDVAlertStyle.xlValidAlertStop, XlFormatConditionOperator.xlBetween, "0", "100")
        lo.ShowTotals = True
        lo.ListColumns("Qty").TotalsCalculation = CType(1, XlTotalsCalculation)
        lo.Range.AutoFilter(2, "Pear")
        lo.Sort.SortFields.Add(lo.ListColumns("Qty").Range, , XlSortOrder.xlDescending)
        lo.Sort.Apply()
        ' A format loaded less than five seconds before is not saved again.
        DbListObjects.GetDbListObject(lo).LastLoadFormatDate = DateTime.MinValue
        File.WriteAllLines(CsvFile, {"ID;Name;Qty", "1;Apple;5", "2;Pear;2", "3;Pear;3"})
        lo.DataBodyRange.Cells(1, 2).Select()

        AddIn.Ribbon.ButtonDbLoad.DoClick()

        lo = CType(lo.Parent, Worksheet).ListObjects(1)
        qty = lo.ListColumns("Qty").DataBodyRange
        Assert.Equal({"0.00", "20", "1", "1", "True", "1"}, {qty.NumberFormat, CStr(qty.ColumnWidth), CStr(qty.FormatConditions.Count), CStr(qty.Validation.Type), CStr(lo.ShowTotals), CStr(CInt(lo.ListColumns("Qty").TotalsCalculation))})
        Assert.Equal({"5", "3", "2"}, Texts(qty))
        Assert.Equal({"Pear", "Pear"}, Texts(lo.ListColumns("Name").DataBodyRange, True))
    End Sub

    ''' <summary>
    ''' The table formats dialog's operations on a table of fp_items: its default format (qty's type
    ''' rule and none on name, name's required-value highlight) cleared and applied again; a format
    ''' kept in the database comes with the next insert of the table, until it is cleared there.
    ''' </summary>
    <Fact>
    Public Sub TableFormatsClearedAppliedAndKeptInTheDatabase()
        Dim lo = InsertTable("TABLE")
        Dim qty = lo.ListColumns("qty").DataBodyRange
        Dim listed = Function(table As ListObject)
                         Dim formats As New List(Of Forms.DbTableFormatInfo)
                         Forms.DbTableFormatInfo.Load(CType(CType(table.Parent, Worksheet).Parent, Workbook), formats)
                         Return formats.Single(Function(f) f.ListObject IsNot Nothing AndAlso f.ListObject.Name = table.Name)
                     End Function
        Dim format = listed(lo)
        Dim shown = Function(table As ListObject) String.Join(" ", table.ListColumns("qty").DataBodyRange.NumberFormat, table.ListColumns("qty").DataBodyRange.Validation.Type,
                                                              table.ListColumns("name").DataBodyRange.Validation.Type, table.ListColumns("name").DataBodyRange.FormatConditions.Count, table.ShowTotals)

        Assert.Equal("General 1 0 1 False", shown(lo))
        format.ClearTableFormat()
        Assert.Equal("General 0 0 0 False", shown(lo))
        format.ApplyDefaultFormat()
        Assert.Equal("General 1 0 1 False", shown(lo))

        qty.NumberFormat = "0.00"
        lo.ShowTotals = True
        format.SaveInWorkbook()
        Assert.True(format.SaveInDatabase(False), DbLoader.LastMessage)
        Dim copy = InsertTable("TABLE")
        Assert.Equal("0.00 1 0 1 True", shown(copy))

        Assert.True(format.ClearInDatabase(), DbLoader.LastMessage)
        Assert.False(listed(copy).SavedInDB)
        Assert.Equal("General 1 0 1 False", shown(InsertTable("TABLE")))
    End Sub

    ''' <summary>
    ''' A pivot of a table of fp_items (a row per name, the sum of qty at C4:C6 with the grand total):
    ''' double-clicking pear's value filters the table to pear when the option is on; typing a value
    ''' writes it to pear's row; the automation object saves it and loads the table again.
    ''' </summary>
    <Fact>
    Public Sub PivotValueDrillsDownAndWritesBackAndIsSavedAndLoaded()
        Dim lo = InsertTable("TABLE")
        Dim wb = CType(CType(lo.Parent, Worksheet).Parent, Workbook)
        Dim ws = CType(wb.Worksheets.Add(), Worksheet)
        Dim pt = wb.PivotCaches().Create(XlPivotTableSourceType.xlDatabase, lo.Name).CreatePivotTable(ws.Range("B3"), "Pivot")
        CType(pt.PivotFields("name"), PivotField).Orientation = XlPivotFieldOrientation.xlRowField
        pt.AddDataField(pt.PivotFields("qty"), "Sum of qty", XlConsolidationFunction.xlSum)
        pt.RefreshTable()
        Dim showDoubleClickPivot = TableViews.DvOptions.ShowDoubleClickPivot
        Try
            TableViews.DvOptions.ShowDoubleClickPivot = False
            Assert.False(App.RaiseSheetBeforeDoubleClick(ws, ws.Range("C5")))
            TableViews.DvOptions.ShowDoubleClickPivot = True
            Assert.False(App.RaiseSheetBeforeDoubleClick(ws, ws.Range("C6")))
            Assert.True(App.RaiseSheetBeforeDoubleClick(ws, ws.Range("C5")))
        Finally
            TableViews.DvOptions.ShowDoubleClickPivot = showDoubleClickPivot
        End Try
        Assert.Same(lo.Parent, App.ActiveSheet)
        Assert.Equal({"pear"}, Texts(lo.ListColumns("name").DataBodyRange, True))

        ws.Activate()
        App.TypeValue(ws.Range("C5"), "7")
        Assert.Equal({"1", "7"}, Texts(lo.ListColumns("qty").DataBodyRange))
        Assert.Equal({"1", "7", "8"}, Texts(ws.Range("C4:C6")))

        Dim utilities = CType(AddIn.GetAutomationObject(), AddInUtilities)
        Assert.True(utilities.SavePivotTable(pt), utilities.LastResultMessage)
        Assert.Equal(7, CInt(Query("SELECT qty FROM fp_items WHERE name = 'pear'")))
        Query("UPDATE fp_items SET qty = 9 WHERE name = 'pear'")
        Assert.True(utilities.LoadPivotTable(pt), utilities.LastResultMessage)
        Assert.Equal({"1", "9", "10"}, Texts(ws.Range("C4:C6")))
    End Sub

    ''' <summary>A pivot of fp_items as Connect Pivot To DB inserts it, laid out with a row per name and pear
    ''' hidden: the table formats dialog saves it in the workbook, and restoring it hides pear again.</summary>
    <Fact>
    Public Sub TableFormatsOfAConnectedPivotRestoreItsHiddenItems()
        Dim ws = NewSheet()
        Dim info As New DbConnectedObjectInfo(DbApplication.GetDbWorkbook(CType(ws.Parent, Workbook)))
        info.Connection.ExcelConnectionString = ConnectionText
        info.QueryObject = "public.fp_items"
        info.TableType = DbConnectedObjectInfo.ExcelTableType.PivotTable
        Assert.True(DbLoader.LoadObjectInformation(info), DbLoader.LastMessage)
        Dim message As String = Nothing
        Dim pt = DbDataTable.InsertListObject(ws, "B3", info, False, Nothing, message)?.PivotTable
        Assert.True(pt IsNot Nothing, message)
        Dim pear = CType(CType(pt.PivotFields("name"), PivotField).PivotItems("pear"), PivotItem)
        CType(pt.PivotFields("name"), PivotField).Orientation = XlPivotFieldOrientation.xlRowField
        pt.AddDataField(pt.PivotFields("qty"))
        pear.Visible = False
        Dim formats As New List(Of Forms.DbTableFormatInfo)
        Forms.DbTableFormatInfo.Load(CType(ws.Parent, Workbook), formats)
        Dim format = formats.Single(Function(f) f.sd IsNot Nothing AndAlso f.sd.PivotTable Is pt)

        format.SaveInWorkbook()
        pear.Visible = True
        format.LoadFromWorkbook()

        Assert.False(pear.Visible)
        Assert.Equal({"Row Labels", "Sum of qty", "apple", "1", "Grand Total", "1"}, Texts(ws.Range("B3:C5")))
    End Sub

    ''' <summary>As above, with new items included in the filter: only pear is saved as hidden, so apple stays shown.</summary>
    <Fact>
    Public Sub TableFormatsOfAPivotIncludingNewItemsHideOnlyTheHiddenItems()
        Dim ws = NewSheet()
        Dim info As New DbConnectedObjectInfo(DbApplication.GetDbWorkbook(CType(ws.Parent, Workbook)))
        info.Connection.ExcelConnectionString = ConnectionText
        info.QueryObject = "public.fp_items"
        info.TableType = DbConnectedObjectInfo.ExcelTableType.PivotTable
        Assert.True(DbLoader.LoadObjectInformation(info), DbLoader.LastMessage)
        Dim message As String = Nothing
        Dim pt = DbDataTable.InsertListObject(ws, "B3", info, False, Nothing, message)?.PivotTable
        Assert.True(pt IsNot Nothing, message)
        Dim name = CType(pt.PivotFields("name"), PivotField)
        name.Orientation = XlPivotFieldOrientation.xlRowField
        pt.AddDataField(pt.PivotFields("qty"))
        name.IncludeNewItemsInFilter = True
        CType(name.PivotItems("pear"), PivotItem).Visible = False
        Dim formats As New List(Of Forms.DbTableFormatInfo)
        Forms.DbTableFormatInfo.Load(CType(ws.Parent, Workbook), formats)
        Dim format = formats.Single(Function(f) f.sd IsNot Nothing AndAlso f.sd.PivotTable Is pt)

        format.SaveInWorkbook()
        format.LoadFromWorkbook()

        Assert.Equal({"Row Labels", "Sum of qty", "apple", "1", "Grand Total", "1"}, Texts(ws.Range("B3:C5")))
    End Sub

    ''' <summary>
    ''' Shuts the add-in down and starts ExcelHost on the workbooks open, as Excel starts with the
    ''' add-in; does the commands and quits. Returns what the host printed.
    ''' </summary>
    Private Function RunHost(ParamArray commands As String()) As String
        AddIn.OnShutdown()
        AddIn = Nothing
        Dim output As New StringWriter()
        Dim failures = ExcelHost.Host.Run(New StringReader(String.Join(vbLf, commands) & vbLf & "quit"), output, App)
        Assert.True(failures = 0, output.ToString())
        Return output.ToString()
    End Function

    ''' <summary>
    ''' A table's context menu Refresh shows a change of its source: Excel's refreshes the query of
    ''' fp_items; a JSON table has no query, so the add-in's Refresh takes its place and reloads it.
    ''' </summary>
    <Fact>
    Public Sub TableContextMenuRefreshShowsTheChangedSource()
        Using service As New Stubs.WebService.WebService()
            Dim lo = InsertTable("TABLE")
            Dim ws = CType(lo.Parent, Worksheet)
            Dim utilities = CType(AddIn.GetAutomationObject(), AddInUtilities)
            Assert.True(utilities.InsertConnectedListObject(ws.Range("H2"), Nothing, service.Url & "/json/products", "HTTP"), utilities.LastResultMessage)
            Query("UPDATE fp_items SET qty = 5 WHERE name = 'pear'")
            service.Products("4")(0)("Name") = "Apricot"

            RunHost("rightclick D3 Refresh", "rightclick I3 Refresh")

            Assert.Equal({"1", "5", "Apricot"}, Texts(ws.Range("E3:E4")).Concat(Texts(ws.Range("I3"))))
        End Using
    End Sub

    ''' <summary>
    ''' A pivot from Connect Pivot To DB, name as rows and the sum of qty, in a workbook open when
    ''' Excel starts with the add-in: of fp_items, Excel's Refresh in its context menu runs the query
    ''' again; of a text file, its cache a recordset that Excel cannot refresh, the add-in's Refresh
    ''' takes its place and loads the changed file. Both show the new sums.
    ''' </summary>
    <Theory>
    <InlineData("TABLE")>
    <InlineData("TEXT")>
    Public Sub PivotContextMenuRefreshShowsTheNewSums(objectType As String)
        File.WriteAllLines(CsvFile, {"id;name;qty", "1;apple;1", "2;pear;2"})
        Dim ws = NewSheet()
        Dim info As New DbConnectedObjectInfo(DbApplication.GetDbWorkbook(CType(ws.Parent, Workbook)))
        If objectType = "TEXT" Then
            info.ObjectType.TypeName = "TEXT"
            info.Connection.Provider = Galtario.Data.DbProviders.TextProvider
            info.Connection.FileName = CsvFile
            info.ObjectCode = CsvFile
        Else
            info.Connection.ExcelConnectionString = ConnectionText
            info.QueryObject = "public.fp_items"
        End If
        info.TableType = DbConnectedObjectInfo.ExcelTableType.PivotTable
        Assert.True(DbLoader.LoadObjectInformation(info), DbLoader.LastMessage)
        Dim message As String = Nothing
        Dim pt = DbDataTable.InsertListObject(ws, "B3", info, False, Nothing, message)?.PivotTable
        Assert.True(pt IsNot Nothing, message)
        CType(pt.PivotFields("name"), PivotField).Orientation = XlPivotFieldOrientation.xlRowField
        pt.AddDataField(pt.PivotFields("qty"), "Sum of qty", XlConsolidationFunction.xlSum)
        pt.RefreshTable()
        File.WriteAllLines(CsvFile, {"id;name;qty", "1;apple;1", "2;pear;5"})
        Query("UPDATE fp_items SET qty = 5 WHERE name = 'pear'")

        Dim output = RunHost("rightclick C4", "rightclick C4 Refresh")

        Assert.Matches("(?m)^  Refresh\r?$", output)
        Assert.Equal({"1", "5", "6"}, Texts(ws.Range("C4:C6")))
    End Sub

    ''' <summary>
    ''' A plain Excel table goes to the database through the ribbon's wizards: merged into fp_items
    ''' (the merge wizard sets the target, Save by Merge updates pear and adds plum), and published
    ''' as a new table whose connected copy keeps the table's formats.
    ''' </summary>
    <Fact>
    Public Sub TableIsMergedAndPublishedThroughTheRibbonWizards()
        Query("DROP TABLE IF EXISTS fp_published")
        Dim ws = NewSheet()
        ws.Range("B2:D4").Value = New Object(,) {{"id", "name", "qty"}, {2.0, "pear", 20.0}, {3.0, "plum", 30.0}}
        Dim lo = ws.ListObjects.Add(XlListObjectSourceType.xlSrcRange, ws.Range("B2:D4"), , XlYesNoGuess.xlYes)
        lo.ListColumns("qty").DataBodyRange.NumberFormat = "0.000"
        ws.Range("C3").Select()

        WizardTests.DriveWizard(
            Sub(wizard)
                WizardTests.Connect(wizard, "PostgreSQL", "savetodb")
                wizard.ListBoxObjects.SelectedIndex = wizard.ListBoxObjects.FindString("public.fp_items (TABLE)")
                wizard.ButtonNext.PerformClick()
                wizard.ButtonFinish.PerformClick()
            End Sub,
            Sub() AddIn.Ribbon.ButtonMergeToDB.DoClick())
        AddIn.Ribbon.ButtonDbSaveByMerge.DoClick()
        Assert.Equal("apple 1, pear 20, plum 30", Query("SELECT string_agg(name || ' ' || qty, ', ' ORDER BY id) FROM fp_items"))

        WizardTests.DriveWizard(
            Sub(wizard)
                WizardTests.Connect(wizard, "PostgreSQL", "savetodb")
                wizard.TextBoxTableName.Text = "fp_published"
                wizard.ButtonFinish.PerformClick()
            End Sub,
            Sub() AddIn.Ribbon.ButtonPublishToDB.DoClick())
        Dim copy = CType(App.ActiveSheet, Worksheet).ListObjects(1)
        Assert.Equal({"20.000", "30.000"}, copy.ListColumns("qty").DataBodyRange.Cells.Cast(Of Range).Select(Function(c) CStr(c.Text)))
    End Sub

    ''' <summary>
    ''' In ExcelHost, typed cells made an Excel table are published through the ribbon's wizard, and a
    ''' pivot of the table made at a cell drills down to pear's rows on a double-click.
    ''' </summary>
    <Fact>
    Public Sub TypedTableIsPublishedAndItsPivotDrillsDown()
        Query("DROP TABLE IF EXISTS fp_typed")
        Dim output As New StringWriter()
        Dim showDoubleClickPivot = TableViews.DvOptions.ShowDoubleClickPivot
        Try
            TableViews.DvOptions.ShowDoubleClickPivot = True
            WizardTests.DriveWizard(
                Sub(wizard)
                    WizardTests.Connect(wizard, "PostgreSQL", "savetodb")
                    wizard.TextBoxTableName.Text = "fp_typed"
                    wizard.ButtonFinish.PerformClick()
                End Sub,
                Sub() Assert.Equal(0, ExcelHost.Host.Run(New StringReader(String.Join(vbLf,
                    "macro InsertAddInSheets", "type B2 name", "type C2 qty", "type B3 pear", "type C3 2", "type B4 plum", "type C4 3", "type B5 pear", "type C5 4",
                    "table B2:C5", "select B3", "click ButtonPublishToDB", "sheet activate Sheet1", "sheet add Pivot", "pivot Table1 A3 name qty", "doubleclick B4", "print", "quit")), output)))
        Finally
            TableViews.DvOptions.ShowDoubleClickPivot = showDoubleClickPivot
        End Try

        Assert.Equal("pear 2, plum 3, pear 4", Query("SELECT string_agg(name || ' ' || qty, ', ' ORDER BY qty) FROM fp_typed"))
        Assert.Matches("\[Sheet1\] .*\r?\n2\tname\tqty\r?\n3\tpear\t2\r?\n5\tpear\t4\r?\n", output.ToString())
    End Sub

    ''' <summary>
    ''' With SQL debug on (as the options' Enable button sets it), Save writes the statement to the
    ''' debug sheet instead of the database; Save on that sheet runs it.
    ''' </summary>
    <Fact>
    Public Sub SqlDebugSaveLogsTheStatementAndSaveOnTheLogRunsIt()
        Dim lo = InsertTable("TABLE")
        Dim wb = CType(CType(lo.Parent, Worksheet).Parent, Workbook)
        App.TypeValue(lo.ListColumns("qty").DataBodyRange.Cells(2), "7")
        DbSheets.SqlDebugEnabled(wb) = True
        lo.DataBodyRange.Cells(2, 2).Select()

        AddIn.Ribbon.ButtonDbSave.DoClick()
        Dim log = CType(wb.Worksheets("SaveToDB_SQLDebug"), Worksheet)
        Assert.Equal(2, CInt(Query("SELECT qty FROM fp_items WHERE name = 'pear'")))
        Assert.Equal("UPDATE public.fp_items SET name = 'pear', qty = 7 WHERE id = 2;", log.Range("D3").Value)

        log.Activate()
        AddIn.Ribbon.ButtonDbSave.DoClick()
        Assert.Equal(7, CInt(Query("SELECT qty FROM fp_items WHERE name = 'pear'")))
        Assert.Equal("Yes", log.Range("E3").Value)
    End Sub

    ''' <summary>A filter on a value list that includes the blank survives a reload: apple and the blank name stay shown, pear is hidden.</summary>
    <Fact>
    Public Sub AValuesFilterWithTheBlankSurvivesAReload()
        File.WriteAllLines(CsvFile, {"ID;Name;Qty", "1;Apple;1", "2;;2", "3;Pear;3"})
        Dim lo = InsertTable("TEXT")
        lo.Range.AutoFilter(2, New String() {"Apple", ""}, XlAutoFilterOperator.xlFilterValues)
        DbListObjects.GetDbListObject(lo).LastLoadFormatDate = DateTime.MinValue
        lo.DataBodyRange.Cells(1, 2).Select()

        AddIn.Ribbon.ButtonDbLoad.DoClick()

        lo = CType(lo.Parent, Worksheet).ListObjects(1)
        Assert.Equal({"1", "2"}, Texts(lo.ListColumns("ID").DataBodyRange, True))
    End Sub

    ''' <summary>Page field name shows apple and pear (two values), page field kind only fruit: the page
    ''' stays ambiguous, so an edit is not written to the source rows.</summary>
    <Fact>
    Public Sub PageValuesStayAmbiguousWhenALaterPageFieldHasOneValue()
        Dim wb = App.Workbooks.Add()
        Dim ws = CType(wb.Worksheets(1), Worksheet)
        ws.Range("A1:C3").Value = New Object(,) {{"name", "kind", "qty"}, {"apple", "fruit", 1}, {"pear", "fruit", 2}}
        Dim lo = ws.ListObjects.Add(XlListObjectSourceType.xlSrcRange, ws.Range("A1:C3"), , XlYesNoGuess.xlYes)
        Dim pt = wb.PivotCaches().Create(XlPivotTableSourceType.xlDatabase, lo.Name).CreatePivotTable(ws.Range("E5"), "Pivot")
        CType(pt.PivotFields("name"), PivotField).Orientation = XlPivotFieldOrientation.xlPageField
        CType(pt.PivotFields("kind"), PivotField).Orientation = XlPivotFieldOrientation.xlPageField
        pt.AddDataField(pt.PivotFields("qty"), "Sum of qty", XlConsolidationFunction.xlSum)
        pt.RefreshTable()

        Assert.True(SaveToDB.ExcelApp.dbPivotTable.GetPivotTablePageValues(pt, New Dictionary(Of String, List(Of String)), True))
    End Sub

End Class
