Imports System.Data.Odbc
Imports System.IO
Imports System.Text.RegularExpressions
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' Excel events and the event handlers kept in xls.handlers, as ExcelHost drives them, on ev_items
''' (PostgreSQL) inserted at A1 through the automation object: rows apple (category 1) and pear (2).
''' </summary>
<Collection("Database")>
Public Class EventJobsTests

    Private Shared ReadOnly Host As String = If(Environment.GetEnvironmentVariable("SAVETODB_TEST_HOST"), "127.0.0.1")
    Private Shared ReadOnly ConnectionText As String = "ODBC;DRIVER={PostgreSQL Unicode};SERVER=" & Host & ";PORT=5432;DATABASE=savetodb;UID=savetodb;PWD=savetodb;"

    ''' <summary>The configuration schema, ev_items, ev_cats, the function ev_items_of(p_cat) and the
    ''' procedure ev_items_set(id, qty).</summary>
    Shared Sub New()
        Execute(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Sql", "postgresql.sql")).Split(";"c).Concat({
            "DROP FUNCTION IF EXISTS ev_items_of(int)",
            "DROP PROCEDURE IF EXISTS ev_items_set(int, int)",
            "DROP TABLE IF EXISTS ev_items",
            "CREATE TABLE ev_items (id serial PRIMARY KEY, name varchar(20), qty int, cat_id int)",
            "DROP TABLE IF EXISTS ev_cats",
            "CREATE TABLE ev_cats (id int PRIMARY KEY, name varchar(20))",
            "INSERT INTO ev_cats VALUES (1, 'fruit'), (2, 'veg')",
            "CREATE FUNCTION ev_items_of(p_cat int) RETURNS TABLE (id int, name varchar, qty int, cat_id int) AS $$ SELECT id, name, qty, cat_id FROM ev_items WHERE cat_id = p_cat $$ LANGUAGE sql",
            "CREATE PROCEDURE ev_items_set(id int, qty int) LANGUAGE sql AS $$ UPDATE ev_items SET qty = $2 * 10 WHERE ev_items.id = $1 $$",
            "DELETE FROM xls.translations WHERE TABLE_NAME LIKE 'ev_%'"}).ToArray())
    End Sub

    Private Shared Sub Execute(ParamArray statements As String())
        Using db As New OdbcConnection(ConnectionText.Substring(5))
            db.Open()
            For Each statement In statements
                If String.IsNullOrWhiteSpace(statement) Then Continue For
                Using command As New OdbcCommand(statement, db)
                    command.ExecuteNonQuery()
                End Using
            Next
        End Using
        SaveToDB.DbLoader.ClearCache()
    End Sub

    ''' <summary>The rows of ev_items as "id name qty cat_id", by id.</summary>
    Private Shared Function Items() As String()
        Dim rows As New List(Of String)
        Using db As New OdbcConnection(ConnectionText.Substring(5)), command As New OdbcCommand("SELECT id, name, qty, cat_id FROM ev_items ORDER BY id", db)
            db.Open()
            Using reader = command.ExecuteReader()
                While reader.Read()
                    rows.Add(String.Join(" ", Enumerable.Range(0, 4).Select(Function(i) reader.GetValue(i))))
                End While
            End Using
        End Using
        Return rows.ToArray()
    End Function

    ''' <summary>Fills ev_items anew and keeps only the handlers given, of ev_items or (with a leading
    ''' "ev_items_of|") of the routine, as "COLUMN_NAME|EVENT_NAME|HANDLER_NAME|HANDLER_TYPE|HANDLER_CODE|TARGET_WORKSHEET";
    ''' an empty part is NULL.</summary>
    Private Shared Sub Prepare(ParamArray handlers As String())
        Execute("TRUNCATE ev_items RESTART IDENTITY",
                "INSERT INTO ev_items (name, qty, cat_id) VALUES ('apple', 1, 1), ('pear', 2, 2)",
                "DELETE FROM xls.handlers WHERE TABLE_NAME LIKE 'ev_%'")
        Using db As New OdbcConnection(ConnectionText.Substring(5)), command As New OdbcCommand("INSERT INTO xls.handlers (TABLE_SCHEMA, TABLE_NAME, COLUMN_NAME, EVENT_NAME, HANDLER_NAME, HANDLER_TYPE, HANDLER_CODE, TARGET_WORKSHEET, EDIT_PARAMETERS) VALUES ('public', ?, ?, ?, ?, ?, ?, ?, false)", db)
            db.Open()
            For Each handler In handlers
                command.Parameters.Clear()
                For Each part In If(handler.StartsWith("ev_items_of|"), handler, "ev_items|" & handler).Split("|"c)
                    command.Parameters.AddWithValue("", If(part = "", CObj(DBNull.Value), part))
                Next
                command.ExecuteNonQuery()
            Next
        End Using
    End Sub

    ''' <summary>Starts the host (on the Excel given), enables the add-in in the active workbook, inserts
    ''' the query object at A1, does the commands and quits; returns what the host printed.</summary>
    Private Shared Function Run(commands As IEnumerable(Of String), Optional excel As Excel.Application = Nothing, Optional queryObject As String = "ev_items") As String
        Dim output As New StringWriter()
        Dim script = {"macro InsertAddInSheets",
                      "macro InsertConnectedListObject A1, """ & ConnectionText & """, ""public." & queryObject & """, """ & If(queryObject.EndsWith("_of"), "FUNCTION", "TABLE") & """"}.Concat(commands).Concat({"quit"})
        Dim failures As Integer = ExcelHost.Host.Run(New StringReader(String.Join(vbLf, script)), output, excel)
        Assert.True(failures = 0, output.ToString())
        Return output.ToString()
    End Function

    ''' <summary>Per print, its rows: the row number, then each cell's text, tabs as spaces.</summary>
    Private Shared Function Prints(output As String) As String()()
        Return Regex.Split(output, "(?m)^\S+ \[.+?\] ").Skip(1).
            Select(Function(print) Regex.Matches(print, "(?m)^(\d+\t.*?)\r?$").Cast(Of Match).Select(Function(m) m.Groups(1).Value.Replace(vbTab, " ")).ToArray()).ToArray()
    End Function

    ''' <summary>The messages the add-in showed.</summary>
    Private Shared Function Messages(output As String) As String()
        Return Regex.Matches(output, "(?m)^message: (.*?)\r?$").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    ''' <summary>A ContextMenu handler of the cat_id column, chosen from the right-click menu of the
    ''' pear row, sends its result where its target says.</summary>
    <Theory>
    <InlineData("SELECT concat('category ', @cat_id)", "_MsgBox", "message: category 2", "1 apple 1 1,2 pear 2 2")>
    <InlineData("UPDATE ev_items SET qty = qty + 10 WHERE id = @id", "_None", "", "1 apple 1 1,2 pear 12 2")>
    <InlineData("SELECT name FROM ev_cats WHERE id = @cat_id", "Categories", "Book1 [Categories] A1:B2", "1 apple 1 1,2 pear 2 2")>
    Public Sub ContextMenuHandlerSendsItsResultToItsTarget(code As String, target As String, shown As String, rows As String)
        Prepare("cat_id|ContextMenu|Show|CODE|" & code & "|" & target)

        Dim output = Run({"rightclick E3 SaveToDB Drill-Down > Show", "print"})

        Assert.Contains(shown, output)
        Assert.Equal(rows.Split(","c), Items())
    End Sub

    ''' <summary>A _Reload handler sets the routine's parameter from its result, and a named cell holding
    ''' the parameter reloads the table when typed into; a value of the wrong type is undone.</summary>
    <Fact>
    Public Sub ReloadHandlerAndParameterCellReloadTheRoutine()
        Prepare("ev_items_of|cat_id|ContextMenu|Other category|CODE|SELECT 3 - @cat_id AS p_cat|_Reload")
        Dim app As New Excel.Application()
        Dim ws As Excel.Worksheet = app.Workbooks.Add().Worksheets(1)
        ws.Names.Add("p_cat", ws.Range("H1"))

        Dim output = Run({"type H1 1", "print", "type H1 x", "print", "rightclick E2 SaveToDB Drill-Down > Other category", "print"}, app, "ev_items_of")

        Assert.Equal({"The 'p_cat' parameter has the integer datatype."}, Messages(output))
        Assert.Equal({"1 _RowNum id name qty cat_id   1", "2 0 1 apple 1 1   "}, Prints(output)(0))
        Assert.Equal(Prints(output)(0), Prints(output)(1))
        Assert.Equal({"1 _RowNum id name qty cat_id   2", "2 0 2 pear 2 2   "}, Prints(output)(2))
    End Sub

    ''' <summary>A handler of the qty column with a message box as target runs on a double-click, on
    ''' selecting the cell, or from the ribbon's Actions menu, with the values of the active row.</summary>
    <Theory>
    <InlineData("qty|DoubleClick", "doubleclick D3")>
    <InlineData("qty|SelectionChange", "select D3")>
    <InlineData("|Actions", "select D3;choose MenuActions Show")>
    Public Sub ClickHandlerShowsItsResult(columnAndEvent As String, commands As String)
        Prepare(columnAndEvent & "|Show|CODE|SELECT concat('qty ', @qty)|_MsgBox")

        Dim output = Run(commands.Split(";"c))

        Assert.Equal({"qty 2"}, Messages(output))
    End Sub

    ''' <summary>An Actions handler naming a procedure runs it with the active row's values as its
    ''' parameters, by name.</summary>
    <Fact>
    Public Sub ProcedureHandlerTakesTheRowValues()
        Prepare("|Actions|ev_items_set|PROCEDURE||_None")

        Run({"select D3", "choose MenuActions ev_items_set"})

        Assert.Equal({"1 apple 1 1", "2 pear 20 2"}, Items())
    End Sub

    ''' <summary>Handlers that act on cell edits (and DoNotSelect, which leaves its column out of the table): Change runs its SQL (and its header gets a comment),
    ''' DoNotChange and ProtectRows undo the edit, FormulaValue fills its column, DoNotSave keeps its
    ''' column out of the save, Formula puts its formula (R1C1 or a table reference) into the column.</summary>
    <Theory>
    <InlineData("qty|Change|Save qty|CODE|UPDATE ev_items SET qty = @qty * 100 WHERE id = @id|", "type D2 5", "", "1 apple 5 1", "1 apple 500 1")>
    <InlineData("qty|DoNotChange||ATTRIBUTE||", "type D2 5", "Do not change columns: qty", "1 apple 1 1", "1 apple 1 1")>
    <InlineData("cat_id|DoNotSelect||ATTRIBUTE||", "", "", "1 apple 1", "1 apple 1 1")>
    <InlineData("|ProtectRows||ATTRIBUTE||", "rightclick B2 Delete > Table Rows", "Do not add or delete rows", "1 apple 1 1", "1 apple 1 1")>
    <InlineData("name|FormulaValue||ATTRIBUTE|=username()|", "type D2 5", "", "1 savetodb 5 1", "1 apple 1 1")>
    <InlineData("name|DoNotSave||ATTRIBUTE||", "type C2 plum;type D2 5;click ButtonDbSave", "", "1 apple 5 1", "1 apple 5 1")>
    <InlineData("qty|Formula||ATTRIBUTE|=ROUND(RC[-2]*10,0)|", "", "", "1 apple 10 1", "1 apple 1 1")>
    <InlineData("qty|Formula||ATTRIBUTE|=[@name]&""!""|", "", "", "1 apple apple! 1", "1 apple 1 1")>
    Public Sub EditHandlerActsOnTheEdit(handler As String, commands As String, message As String, sheetRow As String, databaseRow As String)
        Prepare(handler)
        Dim app As New Excel.Application()
        Dim ws As Excel.Worksheet = app.Workbooks.Add().Worksheets(1)

        Dim output = Run(commands.Split(";"c).Concat({"print"}), app)

        Assert.Equal(message, String.Join(" / ", Messages(output)))
        ' A Change handler's column header says the column is updatable.
        Assert.Equal(handler.Contains("|Change|"), ws.Range("D1").Comment IsNot Nothing)
        Assert.Contains(sheetRow, Prints(output).Last().Select(Function(row) row.Split({" "c}, 3).Last()))
        Assert.Equal(databaseRow, Items()(0))
    End Sub

    ''' <summary>A table row inserted, a row pasted from a copy (it loses its row number) and a row
    ''' deleted, through the table's context menu, save as two inserts, a delete and a change.</summary>
    <Fact>
    Public Sub AddedPastedAndDeletedRowsSave()
        Prepare()

        Dim output = Run({"rightclick B3 Insert > Table Rows Above", "type C3 plum", "type D3 5",
                          "rightclick B4 Insert > Table Rows Above", "select A2:E2", "rightclick A2 Copy", "select A4", "rightclick A4 Paste",
                          "rightclick B5 Delete > Table Rows", "type D2 7", "print", "click ButtonDbSave"})

        Assert.Equal({"1 _RowNum id name qty cat_id", "2 0 1 apple 7 1", "3   plum 5 ", "4  1 apple 1 1"}, Prints(output)(0))
        Assert.Equal({"1 apple 7 1", "3 plum 5 ", "4 apple 1 1"}, Items())
    End Sub

    ''' <summary>A ValidationList handler shows category names in place of their ids, and a name typed
    ''' there saves as its id.</summary>
    <Fact>
    Public Sub ValidationListShowsNamesAndSavesIds()
        Prepare("cat_id|ValidationList|ev_cats|TABLE||")

        Dim output = Run({"print", "type E3 fruit", "click ButtonDbSave", "print"})

        Assert.Equal({"3 1 2 pear 2 veg", "3 1 2 pear 2 fruit"}, Prints(output).Select(Function(rows) rows(2)))
        Assert.Equal({"1 apple 1 1", "2 pear 2 1"}, Items())
    End Sub

    ''' <summary>The table stays connected, with its edit marked, through a sheet rename, save, close
    ''' and open; a copy of its sheet is connected too; a deleted sheet takes its table's configuration
    ''' along.</summary>
    <Fact>
    Public Sub TableConfigurationFollowsTheSheetAndTheWorkbookFile()
        Prepare()
        Dim fileName = Path.Combine(Path.GetTempPath(), "events-" & Guid.NewGuid().ToString("N") & ".xlsx")
        Try
            Dim output = Run({"type D2 7", "sheet rename Items", "workbook save " & fileName, "workbook close", "workbook open " & fileName,
                              "select C2", "click ButtonFilterChangedRows", "print", "click ButtonFilterClear",
                              "sheet copy", "select C2", "click ButtonDbLoad", "print", "sheet delete Items", "workbook save",
                              "macro ShowAddInSheets", "sheet activate SaveToDB_Data", "print"})

            Assert.Equal({"1 _RowNum id name qty cat_id", "2 0 1 apple 7 1"}, Prints(output)(0))
            Assert.Equal({"1 _RowNum id name qty cat_id", "2 0 1 apple 1 1", "3 1 2 pear 2 2"}, Prints(output)(1))
            Assert.Equal({"Sheet1_Table11"}, Regex.Matches(output, "(?m)^\d+\t(\S+)\t\(Default\)\t").Cast(Of Match).Select(Function(m) m.Groups(1).Value))
        Finally
            File.Delete(fileName)
        End Try
    End Sub

    ''' <summary>Starts the add-in as ThisAddIn starts it, inserts ev_items at A1 of a new workbook
    ''' through the automation object, does the steps and shuts the add-in down.</summary>
    Private Shared Sub WithAddIn(steps As Action(Of Excel.Worksheet, SaveToDB.AddInUtilities))
        Dim app As New Excel.Application()
        Dim addIn As New SaveToDB.ThisAddIn(app)
        addIn.OnStartup()
        Try
            Dim ws As Excel.Worksheet = app.Workbooks.Add().Worksheets(1)
            Dim utilities As New SaveToDB.AddInUtilities()
            utilities.InsertAddInSheets(ws.Parent)
            Assert.True(utilities.InsertConnectedListObject(ws.Range("A1"), ConnectionText, "public.ev_items", "TABLE"), utilities.LastResultMessage)
            steps(ws, utilities)
        Finally
            For Each wb As Excel.Workbook In app.Workbooks.Cast(Of Excel.Workbook).ToArray()
                wb.Close(False)
            Next
            addIn.OnShutdown()
        End Try
    End Sub

    ''' <summary>A table renamed keeps its configuration under the new name, and deleting its sheet
    ''' rows removes the table and its configuration.</summary>
    <Fact>
    Public Sub RenamedAndDeletedTablesAreNoticed()
        Prepare()
        WithAddIn(
            Sub(ws, utilities)
                Dim listed = Function() Galtario.ExcelStorage.WorkbookAsDB.LoadArray(ws.Parent, "SaveToDB_Data", "ListObjects")

                ws.ListObjects(1).Name = "Items"
                Assert.True(utilities.Load(ws.ListObjects("Items")), utilities.LastResultMessage)
                Assert.Equal("Items", listed()(1, 1))
                ws.Range("1:3").Delete()

                Assert.Null(listed())
            End Sub)
    End Sub

    ''' <summary>The list editor offers the category names of a SelectionList handler.</summary>
    <Fact>
    Public Sub ListEditorOffersTheSelectionList()
        Prepare("cat_id|SelectionList|ev_cats|TABLE||")
        Dim shown As Boolean = TableViews.DvOptions.ShowListEditor
        TableViews.DvOptions.ShowListEditor = True
        Try
            WithAddIn(
                Sub(ws, utilities)
                    ws.Range("E3").Select()

                    Dim pane = SaveToDB.DbApplication.GetDbWorkbook(ws.Parent).CommonTaskPanes(SaveToDB.DbWorkbook.CommonTaskPane.ListEditor)
                    Assert.Equal({"fruit", "veg"}, pane.Control.Controls.OfType(Of SaveToDB.TaskPartListEditor)().Single().Items.Cast(Of Object))
                End Sub)
        Finally
            TableViews.DvOptions.ShowListEditor = shown
        End Try
    End Sub

    ''' <summary>A ValidationList handler without a handler name has no list; the table loads without it.</summary>
    <Fact>
    Public Sub ValidationListHandlerWithoutANameIsSkipped()
        Prepare("cat_id|ValidationList||CODE|SELECT id, name FROM ev_cats|")

        Dim output = Run({"print"})

        Assert.Equal("3 1 2 pear 2 2", Prints(output).Single()(2))
    End Sub

    ''' <summary>A value that holds its own placeholder, or an empty value for a placeholder met twice,
    ''' is put in once per placeholder.</summary>
    <Fact>
    Public Sub HandlerNamePlaceholdersAreEachReplacedOnce()
        Dim values As New Dictionary(Of String, Object) From {{"name", "a {name}"}, {"qty", ""}}
        Dim expand = Threading.Tasks.Task.Run(Function() SaveToDB.DbHandlers.ExpandHandlerName("{qty}{qty}Show {name}", values))

        Assert.True(expand.Wait(5000), "ExpandHandlerName does not return")
        Assert.Equal("Show a {name}", expand.Result)
    End Sub

    ''' <summary>A ContextMenu handler of a column whose header is translated runs from the menu that
    ''' names it.</summary>
    <Fact>
    Public Sub ContextMenuHandlerOfATranslatedColumnRuns()
        Prepare("cat_id|ContextMenu|Show|CODE|SELECT concat('category ', @cat_id)|_MsgBox")
        Execute("INSERT INTO xls.translations (TABLE_SCHEMA, TABLE_NAME, COLUMN_NAME, LANGUAGE_NAME, TRANSLATED_NAME) VALUES ('public', 'ev_items', 'cat_id', 'en', 'Category')")
        Try
            Dim output = Run({"rightclick E3 SaveToDB Drill-Down > Show"})

            Assert.Equal({"category 2"}, Messages(output))
        Finally
            Execute("DELETE FROM xls.translations WHERE TABLE_NAME LIKE 'ev_%'")
        End Try
    End Sub

End Class
