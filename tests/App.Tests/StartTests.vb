Imports System.Data.Odbc
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports SaveToDB.AppReg
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' The add-in as ExcelHost starts it, with a table of st_items (PostgreSQL) inserted through the
''' automation object: ribbon clicks, cell edits and Excel's own refresh reach the add-in's handlers,
''' and the ribbon jobs DbApp brings in do their work. Each test starts with the full ribbon and no
''' template folder; the values found before are put back afterwards.
''' </summary>
<Collection("Database")>
Public Class StartTests
    Implements IDisposable

    Private Shared ReadOnly Host As String = If(Environment.GetEnvironmentVariable("SAVETODB_TEST_HOST"), "127.0.0.1")
    Private Shared ReadOnly ConnectionText As String = "ODBC;DRIVER={PostgreSQL Unicode};SERVER=" & Host & ";PORT=5432;DATABASE=savetodb;UID=savetodb;PWD=savetodb;"

    ''' <summary>The configuration schema, st_items with two rows, and qty translated as Quantity.</summary>
    Shared Sub New()
        Dim script = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Sql", "postgresql.sql"))
        Using db As New OdbcConnection(ConnectionText.Substring(5))
            db.Open()
            For Each statement In script.Split(";"c).Concat({
                    "DROP TABLE IF EXISTS st_items",
                    "CREATE TABLE st_items (id serial PRIMARY KEY, name varchar(20), qty int)",
                    "INSERT INTO st_items (name, qty) VALUES ('apple', 1), ('pear', 2)",
                    "DELETE FROM xls.translations WHERE TABLE_NAME = 'st_items'",
                    "INSERT INTO xls.translations (TABLE_SCHEMA, TABLE_NAME, COLUMN_NAME, LANGUAGE_NAME, TRANSLATED_NAME) VALUES ('public', 'st_items', 'qty', 'en', 'Quantity')"})
                If String.IsNullOrWhiteSpace(statement) Then Continue For
                Using command As New OdbcCommand(statement, db)
                    command.ExecuteNonQuery()
                End Using
            Next
        End Using
        SaveToDB.DbLoader.ClearCache()
    End Sub

    Private ReadOnly _TestedValues As New RegistryValues("HideAdvancedMenuItems", "TemplatePath", "ShowCellEditor")

    Public Sub Dispose() Implements IDisposable.Dispose
        _TestedValues.Dispose()
    End Sub

    ''' <summary>Starts the host (on the Excel given, with its workbooks), does the commands and quits; returns what the host printed.</summary>
    Private Shared Function RunHost(commands As IEnumerable(Of String), Optional excel As Excel.Application = Nothing) As String
        Dim output As New StringWriter()
        Dim failures As Integer = ExcelHost.Host.Run(New StringReader(String.Join(vbLf, commands.Concat({"quit"}))), output, excel)
        Assert.True(failures = 0, output.ToString())
        Return output.ToString()
    End Function

    ''' <summary>
    ''' Enables the add-in in the blank workbook, inserts st_items at A1, selects B2 and does the commands.
    ''' </summary>
    Private Shared Function Run(ParamArray commands As String()) As String
        Return RunHost({"macro InsertAddInSheets",
                        "macro InsertConnectedListObject A1, """ & ConnectionText & """, ""public.st_items"", ""TABLE""",
                        "select C2"}.Concat(commands))
    End Function

    ''' <summary>Per print, its lines that match the pattern: the first group, tabs as spaces.</summary>
    Private Shared Function Prints(output As String, pattern As String) As String()()
        Return Regex.Split(output, "(?m)^\S+ \[.+?\] ").Skip(1).
            Select(Function(print) Regex.Matches(print, "(?m)^" & pattern & "\r?$").Cast(Of Match).Select(Function(m) m.Groups(1).Value.Replace(vbTab, " ")).ToArray()).ToArray()
    End Function

    ''' <summary>A row a print shows: its number, then each cell's text.</summary>
    Private Const RowLine As String = "(\d+\t.*?)"
    ''' <summary>A name a print shows, with what it refers to.</summary>
    Private Const NameLine As String = "name (.*?)"

    ''' <summary>
    ''' The header typed over is put back by the reload the ribbon starts; Excel's own refresh writes the
    ''' field name qty, which the add-in's AfterRefresh translates back.
    ''' </summary>
    <Fact>
    Public Sub ReloadAndExcelRefreshReachTheAddIn()
        Dim output = Run("type D1 amount", "click ButtonDbLoad", "print", "refresh", "print")

        Assert.Equal({"1 _RowNum id name Quantity", "1 _RowNum id name Quantity"}, Prints(output, RowLine).Select(Function(rows) rows(0)))
    End Sub

    <Theory>
    <InlineData("ButtonFilterChangedRows", "1 2")>
    <InlineData("ButtonFilterNewAndChangedRows", "1 2")>
    <InlineData("ButtonFilterNewRows", "1")>
    <InlineData("ButtonFilterClear", "1 2 3")>
    Public Sub EditedRowIsMarkedAndTheFiltersShowIt(button As String, visibleRows As String)
        Dim output = Run("type D2 7", "click " & button, "print")

        Assert.Equal(visibleRows, String.Join(" ", Prints(output, RowLine).Single().Select(Function(row) row.Split(" "c)(0))))
    End Sub

    ''' <summary>Excel's refresh of an edited table asks to save the changes first; answered No, the
    ''' table is loaded again without saving.</summary>
    <Fact>
    Public Sub SaveQuestionAnsweredNoReloadsWithoutSaving()
        Dim output = Run("type D2 7", "answer No", "refresh", "print")

        Assert.Contains("message: Do you want to save the changes", output)
        Assert.Equal("2 0 1 apple 1", Prints(output, RowLine).Single()(1))
        Using db As New OdbcConnection(ConnectionText.Substring(5)), command As New OdbcCommand("SELECT qty FROM st_items WHERE name = 'apple'", db)
            db.Open()
            Assert.Equal(1, CInt(command.ExecuteScalar()))
        End Using
    End Sub

    ''' <summary>A name typed just below the table makes a new row of it, which Save inserts.</summary>
    <Fact>
    Public Sub RowTypedBelowTheTableIsSaved()
        Dim output = Run("type C4 plum", "macro GetSaveSQL")

        Assert.Contains(vbLf & "INSERT INTO public.st_items (name) VALUES ('plum');", output)
    End Sub

    ''' <summary>Fields at F1 (answering the input box): a value typed there goes to the cursor row, and
    ''' selecting another row shows that row.</summary>
    <Fact>
    Public Sub FormFieldsFollowTheCursorRowAndWriteBack()
        Dim output = Run("answer F1", "click ButtonAddFormFields", "type G2 plum", "select C3", "print", "click ButtonRemoveFormFields", "print")

        Assert.Equal({"1 _RowNum id name Quantity  id 2", "2 0 1 plum 1  name pear", "3 1 2 pear 2  Quantity 2"}, Prints(output, RowLine)(0))
        Assert.Equal({"Sheet1!field_Sheet1_Table1_id =Sheet1!$G$1 Sheet1!field_Sheet1_Table1_name =Sheet1!$G$2 Sheet1!field_Sheet1_Table1_qty =Sheet1!$G$3", ""},
                     Prints(output, NameLine).Select(Function(names) String.Join(" ", names)))
    End Sub

    <Fact>
    Public Sub TableCursorComesAndGoesAndBrokenNamesAreCleaned()
        Dim output = Run("click ButtonAddTableCursor", "print", "click ButtonRemoveTableCursor", "print",
                         "click ButtonAddTableCursor", "sheet delete SaveToDB_Cursors", "print", "click ButtonCleanNamedCells", "print")

        Assert.Equal({"CursorRow_Sheet1_Table1 =SaveToDB_Cursors!$A$2", "", "CursorRow_Sheet1_Table1 =#REF!", ""}, Prints(output, NameLine).Select(Function(names) String.Join(" ", names)))
    End Sub

    ''' <summary>The workbook is open before the add-in starts, as when Excel opens a file; pear's row is
    ''' gone from the pivot's source table, so the refreshed pivot has no record of pear.</summary>
    <Fact>
    Public Sub CleanPivotItemsDeletesItemsWithoutRecords()
        Dim app As New Excel.Application()
        Dim book = app.Workbooks.Add()
        Dim sheet As Excel.Worksheet = book.Worksheets(1)
        sheet.Range("A1:A3").Value = New Object(,) {{"name"}, {"apple"}, {"pear"}}
        Dim table = sheet.ListObjects.Add(Excel.XlListObjectSourceType.xlSrcRange, sheet.Range("A1:A3"), , Excel.XlYesNoGuess.xlYes)
        Dim pivot = book.PivotCaches().Create(Excel.XlPivotTableSourceType.xlDatabase, table.Name).CreatePivotTable("Sheet1!C1", "Pivot1")
        Dim field As Excel.PivotField = pivot.PivotFields("name")
        field.Orientation = Excel.XlPivotFieldOrientation.xlRowField
        table.ListRows(2).Delete()

        RunHost({"click ButtonCleanPivotItems"}, app)

        Assert.Equal({"apple"}, CType(field.PivotItems(), Excel.PivotItems).Cast(Of Excel.PivotItem).Select(Function(item) item.Name))
    End Sub

    ''' <summary>The registration tool is not installed: its button fails with the add-in's message.</summary>
    <Fact>
    Public Sub TemplateOpensAsNewWorkbookAndMissingToolFailsWithMessage()
        Dim folder = Path.Combine(Path.GetTempPath(), "StartTests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(folder, "Sales"))
        Dim template = New Excel.Application().Workbooks.Add()
        CType(template.Worksheets(1), Excel.Worksheet).Range("A1").Value = "Order"
        template.SaveAs(Path.Combine(folder, "Sales", "Orders.xlsx"))
        DbRegistry.TemplatePath = folder
        Try
            Dim output = RunHost({"choose MenuWorkbookTemplates Sales > Orders.xlsx", "print", "click ButtonRegisterProduct"})

            Assert.Equal({"1 Order"}, Prints(output, RowLine).Single())
            Assert.Contains("message: RegisterProduct.exe ", output)
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

    ''' <summary>A template path set through Options, twice, lists its templates once, in a menu shown at once.</summary>
    <Fact>
    Public Sub TemplatePathSetTwiceListsItsTemplatesOnce()
        Dim folder = Path.Combine(Path.GetTempPath(), "StartTests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(folder, "Sales"))
        File.WriteAllText(Path.Combine(folder, "Sales", "Orders.xlsx"), "")
        Try
            Dim setPath = "macro Options.set_TemplatePath """ & folder & """"
            Dim output = RunHost({setPath, setPath, "choose MenuWorkbookTemplates"})

            Assert.Single(Regex.Matches(output, "Sales > Orders.xlsx"))
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub HideAdvancedMenuItemsHidesThemUntilUnchecked()
        Dim output = Run("click CheckBoxHideAdvancedMenuItems", "ribbon", "click CheckBoxHideAdvancedMenuItems", "ribbon")

        Dim states = Regex.Matches(output, "(?m)^ *\w+ (?:CheckBoxHideAdvancedMenuItems|ButtonDbSaveSQL) .*?\r?$").Cast(Of Match).Select(Function(m) m.Value.Trim().Replace(" disabled", "").Replace(" *", ""))
        Assert.Equal({"button ButtonDbSaveSQL ""Show Save SQL"" hidden", "checkBox CheckBoxHideAdvancedMenuItems ""Hide Advanced Menu Items"" [x]",
                      "button ButtonDbSaveSQL ""Show Save SQL""", "checkBox CheckBoxHideAdvancedMenuItems ""Hide Advanced Menu Items"" [ ]"}, states)
    End Sub

    ''' <summary>On a blank sheet the simple ribbon still offers Connect to Database and Options; the trial notice is a button.</summary>
    <Fact>
    Public Sub HideAdvancedMenuItemsOnABlankSheetKeepsConnectAndOptions()
        Dim output = RunHost({"click CheckBoxHideAdvancedMenuItems", "ribbon", "click CheckBoxHideAdvancedMenuItems"})

        Assert.Matches("group \w+ ""Wizards""\r?\n\s+button ButtonConnectToDB2 ", output)
        Assert.Contains("button LabelCopyrightInfo3 ", output)
    End Sub

    ''' <summary>Show Cell Editor turned off is stored when the add-in shuts down, for the next start.</summary>
    <Fact>
    Public Sub ShowCellEditorTurnedOffIsKeptForTheNextStart()
        TableViews.DvOptions.ShowCellEditor = True
        Try
            RunHost({"click CheckBoxShowCellEditor"})

            Assert.False(CBool(DbRegistry.GetValue("ShowCellEditor", True)))
        Finally
            TableViews.DvOptions.ShowCellEditor = True
        End Try
    End Sub

    ''' <summary>With Open the last workbook at startup on, the workbook saved is opened at the next start;
    ''' once its file is gone, the start skips it without a message.</summary>
    <Fact>
    Public Sub LastWorkbookSavedOpensAtTheNextStart()
        Dim saved = Path.Combine(Path.GetTempPath(), "StartTests-" & Guid.NewGuid().ToString("N") & ".xlsx")
        Using New RegistryValues("AutoOpenLastFile", "LastFile")
            Try
                RunHost({"macro Options.set_AutoOpenLastFile TRUE", "type A1 saved", "workbook save " & saved})

                Assert.Equal({"1 saved"}, Prints(RunHost({"print"}), RowLine).Single())
                File.Delete(saved)
                Assert.DoesNotContain("message:", RunHost({"print"}))
            Finally
                TableViews.DvOptions.AutoOpenLastFile = False
                File.Delete(saved)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub WorkbookInfoListsTheLoadedConfiguration()
        Run("click ButtonWorkbookInfo")

        Using info = System.Windows.Forms.Application.OpenForms.OfType(Of SaveToDB.Forms.FormWorkbookInfo)().Single()
            Dim rows = info.TableConfigurations.Rows.Cast(Of DataGridViewRow).Select(Function(row) String.Join(" | ", row.Cells.Cast(Of DataGridViewCell).Select(Function(cell) cell.FormattedValue)))
            Assert.Equal({"PostgreSQL." & Host & " | savetodb | savetodb | Fields | public.st_items"}, rows)
        End Using
    End Sub

    ''' <summary>Clean Named Cells deletes a name whose reference is gone, and keeps a named constant.</summary>
    <Fact>
    Public Sub CleanNamedCellsKeepsNamedConstants()
        Dim app As New Excel.Application()
        Dim book = app.Workbooks.Add()
        book.Names.Add("rate", "=0.2")
        book.Names.Add("gone", "=#REF!")

        Dim output = RunHost({"click ButtonCleanNamedCells", "print"}, app)

        Assert.Equal({"rate =0.2"}, Prints(output, NameLine).Single())
    End Sub

    ''' <summary>Fields at F1, then a reload with the header active leaves no cursor row: a value typed
    ''' into a field is not written to the table's header.</summary>
    <Fact>
    Public Sub FormFieldTypedWithoutACursorRowLeavesTheHeader()
        Dim output = Run("answer F1", "click ButtonAddFormFields", "select C1", "click ButtonDbLoad", "type G2 plum", "print")

        Assert.Equal({"1 _RowNum id name Quantity  id 1", "2 0 1 apple 1  name plum"}, Prints(output, RowLine)(0).Take(2))
    End Sub

End Class
