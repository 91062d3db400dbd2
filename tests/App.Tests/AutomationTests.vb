Imports System.Data.Odbc
Imports System.IO
Imports System.Text.RegularExpressions
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' The automation object (AddInUtilities) called as a macro calls it, in ExcelHost with the add-in
''' started, against PostgreSQL: a few scripts walk its members (source, metadata, save, load,
''' parameters, named cells, cursor, options, add-in sheets), and the ribbon's wizard jobs the
''' scripts need (a connected pivot table, the configuration workbook).
''' </summary>
<Collection("Database")>
Public Class AutomationTests

    Private Shared ReadOnly Host As String = If(Environment.GetEnvironmentVariable("SAVETODB_TEST_HOST"), "127.0.0.1")
    Private Shared ReadOnly ConnectionText As String = "ODBC;DRIVER={PostgreSQL Unicode};SERVER=" & Host & ";PORT=5432;DATABASE=savetodb;UID=savetodb;PWD=savetodb;"
    Private Shared ReadOnly Connection As String = """" & ConnectionText & """"

    ''' <summary>The statements of the configuration schema's script.</summary>
    Private Shared ReadOnly ConfigurationScript As String() = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Sql", "postgresql.sql")).
        Split(";"c).Where(Function(statement) Not String.IsNullOrWhiteSpace(statement)).ToArray()

    ''' <summary>The configuration schema; au_items with three rows, an empty au_copy of it, and au_items_of(category).</summary>
    Public Sub New()
        Query("savetodb", ConfigurationScript.Concat({
              "DROP TABLE IF EXISTS au_items",
              "CREATE TABLE au_items (id serial PRIMARY KEY, name varchar(20), qty int, category varchar(10))",
              "INSERT INTO au_items (name, qty, category) VALUES ('apple', 1, 'fruit'), ('pear', 2, 'fruit'), ('leek', 3, 'veg')",
              "DROP TABLE IF EXISTS au_copy",
              "CREATE TABLE au_copy (id int PRIMARY KEY, name varchar(20), qty int, category varchar(10))",
              "DROP FUNCTION IF EXISTS au_items_of(varchar)",
              "CREATE FUNCTION au_items_of(category varchar) RETURNS TABLE (id int, name varchar, qty int) AS $$ SELECT i.id, i.name, i.qty FROM au_items i WHERE i.category = au_items_of.category ORDER BY i.id $$ LANGUAGE sql"}).ToArray())
        SaveToDB.DbLoader.ClearCache()
    End Sub

    ''' <summary>Runs the statements in the database; returns the first column of the last one's rows, joined by spaces.</summary>
    Private Shared Function Query(database As String, ParamArray statements As String()) As String
        Dim result As New List(Of String)
        Using db As New OdbcConnection(ConnectionText.Substring(5).Replace("DATABASE=savetodb;", "DATABASE=" & database & ";"))
            db.Open()
            For Each statement In statements
                result.Clear()
                Using command As New OdbcCommand(statement, db), reader = command.ExecuteReader()
                    While reader.Read()
                        result.Add(Convert.ToString(reader(0)))
                    End While
                End Using
            Next
        End Using
        Return String.Join(" ", result)
    End Function

    ''' <summary>Starts the host (on the Excel given), enables the add-in in the active workbook, does
    ''' the commands and quits; returns what the host printed.</summary>
    Private Shared Function RunHost(commands As IEnumerable(Of String), Optional excel As Excel.Application = Nothing) As String
        Dim output As New StringWriter()
        Dim failures As Integer = ExcelHost.Host.Run(New StringReader(String.Join(vbLf, {"macro InsertAddInSheets"}.Concat(commands).Concat({"quit"}))), output, excel)
        Assert.True(failures = 0, output.ToString())
        Return output.ToString()
    End Function

    ''' <summary>The rows a print shows of the columns given (1 is A), as "a b c", print by print.</summary>
    Private Shared Function Rows(output As String, firstColumn As Integer, lastColumn As Integer) As String()
        Return Regex.Split(output, "(?m)^\S+ \[.+?\] ").Skip(1).
            Select(Function(print) String.Join(" | ", Regex.Matches(print, "(?m)^\d+\t(.*?)\r?$").Cast(Of Match).
                Select(Function(m) String.Join(" ", m.Groups(1).Value.Split(ControlChars.Tab).Skip(firstColumn - 1).Take(lastColumn - firstColumn + 1)).Trim()).
                Where(Function(row) row <> ""))).ToArray()
    End Function

    ''' <summary>
    ''' A table's source and metadata are read; a copied row, an edit and a merge are saved; changes
    ''' are saved or thrown away by the sheet and workbook loops.
    ''' </summary>
    <Fact>
    Public Sub TableScriptReadsTheSourceAndSavesAndLoads()
        Dim output = RunHost({
            "macro InsertConnectedListObject A1, " & Connection & ", ""public.au_items"", ""TABLE""",
            "macro get_QueryObject Sheet1_Table1", "macro get_CommandText Sheet1_Table1", "macro GetFields Sheet1_Table1",
            "macro ReloadQueryList Sheet1_Table1", "macro GetQueryListItems Sheet1_Table1",
            "select C2", "macro CopyAndInsertRows", "type C2 plum", "type D3 5", "macro GetSaveSQL", "macro Save",
            "macro SaveByMergeDirect Sheet1_Table1, " & Connection & ", ""public.au_copy"", ""TABLE""",
            "type E2 saved", "macro SaveAllWorkbookTables , FALSE",
            "type E2 dropped", "macro LoadAllSheetTables , , TRUE", "print"})

        Assert.Contains(vbLf & "public.au_items" & vbLf & "SELECT * FROM public.au_items" & vbLf & "id, name, qty, category" & vbLf & "True" & vbLf, output)
        Assert.Matches("(?m)^public\.au_copy, .*public\.au_items, public\.au_items_of, ", output)
        Assert.Contains("INSERT INTO public.au_items (name, qty, category) VALUES ('plum', 1, 'fruit');", output)
        Assert.Contains("UPDATE public.au_items SET name = 'apple', qty = 5, category = 'fruit' WHERE id = 1;", output)
        Assert.Equal("apple pear leek plum", Query("savetodb", "SELECT name FROM au_items ORDER BY id"))
        Assert.Equal("5 2 3 1", Query("savetodb", "SELECT qty FROM au_copy ORDER BY id"))
        Assert.Equal("saved", Query("savetodb", "SELECT category FROM au_items WHERE category NOT IN ('fruit', 'veg')"))
        Assert.DoesNotContain("dropped", Rows(output, 5, 5).Single())
    End Sub

    ''' <summary>
    ''' A function's parameter takes the value of its named cell (workbook level: typing into it
    ''' reloads nothing) when the script rebuilds the command text, and the predefined names show the
    ''' object; the table put in its place filters by a ribbon field whose value goes back to the
    ''' named cell; the cursor moves over the rows and the form fields follow it.
    ''' </summary>
    <Fact>
    Public Sub ParameterScriptFollowsNamedCellsRibbonFieldsAndTheCursor()
        Dim app As New Excel.Application()
        Dim book = app.Workbooks.Add()
        book.Names.Add("category", "=Sheet1!$H$1")
        book.Names.Add("SaveToDB_Object", "=Sheet1!$H$2")
        book.Names.Add("SaveToDB_CommandText", "=Sheet1!$H$3")

        Dim output = RunHost({
            "macro InsertConnectedListObject A1, " & Connection & ", ""public.au_items_of"", ""FUNCTION""",
            "type H1 fruit", "print", "macro RebuildCommandTextFromNamedCells", "print",
            "macro ReloadQueryList", "macro set_QueryObject Sheet1_Table1, ""public.au_items""", "macro get_LastResultMessage",
            "macro set_IsRibbonField Sheet1_Table1, ""category"", TRUE", "macro HasParameter Sheet1_Table1, ""category""",
            "macro set_ParameterValue Sheet1_Table1, ""category"", ""veg""", "macro Load", "print",
            "macro set_ParameterValue Sheet1_Table1, ""category"", ""fruit""", "macro Load",
            "answer J1", "click ButtonAddFormFields", "macro AddTableCursor",
            "macro MoveLast", "macro MoveNext", "macro MovePrevious", "macro get_LastResultMessage", "print"}, app)

        Assert.Equal({"name", "name | apple | pear", "name | leek", "name | apple | pear"}, Rows(output, 3, 3))
        Assert.Equal({"fruit | public.au_items_of | SELECT * FROM public.au_items_of(NULL)", "fruit | public.au_items_of | SELECT * FROM public.au_items_of('fruit')"}, Rows(output, 8, 8).Take(2))
        Assert.Matches("^veg \| public\.au_items \| SELECT .*'veg'", Rows(output, 8, 8)(2))
        Assert.Contains(vbLf & "ok" & vbLf & "(nothing)" & vbLf & "True" & vbLf, output)
        Assert.Contains(vbLf & "True" & vbLf & "False" & vbLf & "True" & vbLf & "ok" & vbLf, output)
        Assert.Equal("id 1 | name apple | qty 1 | category fruit", Rows(output, 10, 11).Last())
    End Sub

    ''' <summary>
    ''' Options: the workbook's passwords encrypted in its query table (Excel's own refresh still
    ''' loads, after saving the change), its data language kept in the workbook, the default data
    ''' language read back; the add-in sheets hidden and shown.
    ''' </summary>
    <Fact>
    Public Sub OptionsScriptEncryptsPasswordsAndKeepsLanguagesAndSheets()
        Dim app As New Excel.Application()
        Dim sheet As Excel.Worksheet = app.Workbooks.Add().Worksheets(1)
        Dim output As String
        Using New RegistryValues("DataLanguage")
            output = RunHost({
                "macro InsertConnectedListObject A1, " & Connection & ", ""public.au_items"", ""TABLE""",
                "macro Options.set_EncryptWorkbookPasswords , TRUE", "macro Options.set_WorkbookDataLanguage , ""de-DE""",
                "macro Options.set_DefaultDataLanguage ""fr-FR""", "macro Options.get_DefaultDataLanguage", "macro Options.set_DefaultDataLanguage ""en-US""",
                "type C2 plum", "select C2", "refresh",
                "macro HideAddInSheets", "print", "macro ShowAddInSheets", "sheet activate SaveToDB_Data", "print"}, app)
        End Using

        Assert.Contains(vbLf & "fr-FR" & vbLf, output)
        Assert.Contains("PWD=savetodb@", CStr(sheet.ListObjects(1).QueryTable.Connection))
        Assert.Equal("plum", Query("savetodb", "SELECT name FROM au_items WHERE id = 1"))
        Assert.Contains("SaveToDB_Data (hidden), SaveToDB_LoadedID (hidden)", output)
        Assert.Matches("Start Workbook Options\t*\r?\n12\tde-DE\tTRUE\t", output)
    End Sub

    <Fact>
    Public Sub RemoveAddInSheetsRemovesThem()
        Dim output = RunHost({"macro RemoveAddInSheets", "print"})

        Assert.Matches("(?m)^True\r?\n.*; sheets: Sheet1\r?$", output)
    End Sub

    ''' <summary>The host with the add-in (on the Excel given), the ribbon's connection wizard driven to
    ''' the PostgreSQL database (and to the object given) when a command opens it.</summary>
    Private Shared Function RunHostWithWizard(excel As Excel.Application, database As String, queryObject As String, ParamArray commands As String()) As String
        Dim output As String = Nothing
        WizardTests.DriveWizard(
            Sub(wizard)
                WizardTests.Connect(wizard, "PostgreSQL", database)
                If queryObject IsNot Nothing Then wizard.ListBoxObjects.SelectedIndex = wizard.ListBoxObjects.FindString(queryObject)
                wizard.ButtonFinish.PerformClick()
            End Sub,
            Sub() output = RunHost(commands, excel))
        Return output
    End Function

    ''' <summary>The configuration workbook of a new configuration (its tables empty): a sheet per
    ''' configuration table, each with its table.</summary>
    <Fact>
    Public Sub MakeFrameworkWorkbookInsertsAConfigurationTablePerSheet()
        If Query("savetodb", "SELECT COUNT(*) FROM pg_database WHERE datname = 'savetodb_framework'") = "0" Then Query("savetodb", "CREATE DATABASE savetodb_framework")
        Query("savetodb_framework", ConfigurationScript.Concat({"DELETE FROM xls.objects", "DELETE FROM xls.handlers", "DELETE FROM xls.translations", "DELETE FROM xls.formats"}).ToArray())

        Dim output = RunHostWithWizard(Nothing, "savetodb_framework", Nothing, "click ButtonMakeFrameworkWorkbook",
            "sheet activate objects", "print", "sheet activate handlers", "print", "sheet activate translations", "print", "sheet activate formats", "print")

        Assert.Equal({"objects_Table1 B6", "handlers_Table1 B6", "translations_Table1 B6", "formats_Table1 B6"},
                     Regex.Matches(output, "(?m)^table (\w+ B6):").Cast(Of Match).Select(Function(m) m.Groups(1).Value))
    End Sub

    ''' <summary>A pivot table the wizard connects is reloaded and saved through the automation object.</summary>
    <Fact>
    Public Sub ConnectedPivotTableLoadsAndSaves()
        Dim output = RunHostWithWizard(Nothing, "savetodb", "public.au_items (TABLE)", "answer A3", "click ButtonConnectPivotToDB", "print",
            "macro LoadPivotTable Sheet1_PivotTable1", "macro SavePivotTable Sheet1_PivotTable1", "macro get_LastResultMessage")

        Assert.Contains("pivot Sheet1_PivotTable1 A3" & vbLf & "True" & vbLf & "True" & vbLf & "ok" & vbLf, output.Replace(vbCr, ""))
    End Sub

    ''' <summary>The pivot the wizard connects reads its query: with category as its row field and the
    ''' sum of qty, it shows each category's total.</summary>
    <Fact>
    Public Sub ConnectedPivotTableShowsTheQuerysData()
        Dim app As New Excel.Application()
        Dim sheet As Excel.Worksheet = app.Workbooks.Add().Worksheets(1)

        RunHostWithWizard(app, "savetodb", "public.au_items (TABLE)", "answer A3", "click ButtonConnectPivotToDB")

        Dim pivot As Excel.PivotTable = sheet.PivotTables(1)
        CType(pivot.PivotFields("category"), Excel.PivotField).Orientation = Excel.XlPivotFieldOrientation.xlRowField
        pivot.AddDataField(pivot.PivotFields("qty"))
        pivot.RefreshTable()
        Assert.Equal({"fruit 3", "veg 3", "Grand Total 6"}, Enumerable.Range(4, 3).Select(Function(r) sheet.Cells(r, 1).Text & " " & sheet.Cells(r, 2).Text))
    End Sub

End Class
