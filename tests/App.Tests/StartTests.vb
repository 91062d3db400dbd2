Imports System.Data.Odbc
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Windows.Forms

''' <summary>
''' The add-in as ExcelHost starts it, with a table of st_items (PostgreSQL) inserted through the
''' automation object: ribbon clicks, cell edits and Excel's own refresh reach the add-in's handlers,
''' and the ribbon jobs DbApp brings in do their work.
''' </summary>
<Collection("Database")>
Public Class StartTests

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

    ''' <summary>Starts the host (on the Excel given, with its workbooks), does the commands and quits; returns what the host printed.</summary>
    Private Shared Function RunHost(commands As IEnumerable(Of String), Optional excel As Microsoft.Office.Interop.Excel.Application = Nothing) As String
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
                        "select B2"}.Concat(commands))
    End Function

    ''' <summary>The rows each print shows, as "row: cells".</summary>
    Private Shared Function Prints(output As String) As String()()
        Return Regex.Split(output, "(?m)^\S+ \[.+?\] ").Skip(1).
            Select(Function(print) Regex.Matches(print, "(?m)^(\d+)\t(.*?)\r?$").Cast(Of Match).Select(Function(m) m.Groups(1).Value & ": " & m.Groups(2).Value.Replace(vbTab, " ")).ToArray()).ToArray()
    End Function

    <Fact>
    Public Sub RibbonClickCellEditAndExcelRefreshReachTheAddIn()
        Dim output = Run("type B1 title", "click ButtonDbLoad", "print", "refresh", "print")

        Dim prints = StartTests.Prints(output)
        Assert.Equal("1: id name Quantity", prints(0)(0))
        Assert.Equal("1: id name Quantity", prints(1)(0))
    End Sub

    <Theory>
    <InlineData("ButtonFilterChangedRows", "2")>
    <InlineData("ButtonFilterNewAndChangedRows", "2")>
    <InlineData("ButtonFilterNewRows", "")>
    <InlineData("ButtonFilterClear", "2 3")>
    Public Sub EditedRowIsMarkedAndTheFiltersShowIt(button As String, visibleRows As String)
        Dim output = Run("type C2 7", "click " & button, "print")

        Assert.Equal(visibleRows, String.Join(" ", Prints(output).Last().Skip(1).Select(Function(r) r.Substring(0, r.IndexOf(":"c)))))
    End Sub

    <Fact>
    Public Sub FormFieldsFollowTheCursorRowAndWriteBack()
        Dim output = Run("answer F1", "click ButtonAddFormFields", "type G1 plum", "select B3", "print", "click ButtonRemoveFormFields", "print")

        Dim prints = StartTests.Prints(output)
        Assert.Equal({"1: id name Quantity   name pear", "2: 1 plum 1   Quantity 2"}, prints(0).Take(2))
        Assert.Contains("name Sheet1!field_Sheet1_Table1_name =Sheet1!$G$1", output)
        Assert.DoesNotContain("field_", output.Substring(output.LastIndexOf("[Sheet1]", StringComparison.Ordinal)))
    End Sub

    <Fact>
    Public Sub TableCursorComesAndGoesAndBrokenNamesAreCleaned()
        Dim output = Run("click ButtonAddTableCursor", "print", "click ButtonRemoveTableCursor", "print",
                         "click ButtonAddTableCursor", "sheet delete SaveToDB_Cursors", "print", "click ButtonCleanNamedCells", "print")

        Dim names = Regex.Split(output, "(?m)^\S+ \[.+?\] ").Skip(1).Select(Function(print) String.Join(" ", Regex.Matches(print, "(?m)^name (.*?)\r?$").Cast(Of Match).Select(Function(m) m.Groups(1).Value))).ToArray()
        Assert.Equal({"CursorRow_Sheet1_Table1 =SaveToDB_Cursors!$A$2", "", "CursorRow_Sheet1_Table1 =#REF!", ""}, names)
    End Sub

    <Fact>
    Public Sub CleanPivotItemsDeletesItemsWithoutRecords()
        Dim app As New Microsoft.Office.Interop.Excel.Application()
        Dim book = app.Workbooks.Add()
        Dim sheet As Microsoft.Office.Interop.Excel.Worksheet = book.Worksheets(1)
        sheet.Range("A1").Value = "name"
        sheet.Range("A2").Value = "apple"
        Dim pivot = book.PivotCaches().Create(Microsoft.Office.Interop.Excel.XlPivotTableSourceType.xlDatabase, "Sheet1!A1:A2").CreatePivotTable("Sheet1!C1", "Pivot1")
        Dim field As Microsoft.Office.Interop.Excel.PivotField = pivot.PivotFields("name")
        field.Orientation = Microsoft.Office.Interop.Excel.XlPivotFieldOrientation.xlRowField
        ' As a refresh leaves them: apple has a record, pear was deleted from the source.
        CType(field.PivotItems(), Microsoft.Office.Interop.Excel.PivotItems).Add("pear")
        CType(field.PivotItems("apple"), Microsoft.Office.Interop.Excel.PivotItem).RecordCount = 1

        RunHost({"click ButtonCleanPivotItems"}, app)

        Assert.Equal({"apple"}, CType(field.PivotItems(), Microsoft.Office.Interop.Excel.PivotItems).Cast(Of Microsoft.Office.Interop.Excel.PivotItem).Select(Function(item) item.Name))
    End Sub

End Class
