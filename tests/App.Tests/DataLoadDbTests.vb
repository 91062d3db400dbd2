Imports System.Data.Odbc
Imports System.IO
Imports Galtario.Data
Imports Microsoft.Office.Interop.Excel
Imports SaveToDB

''' <summary>
''' Loading against PostgreSQL and MariaDB: connected tables inserted and reloaded through
''' DbDataTable, metadata and configuration, query lists, value lists and failures.
''' Each test creates its objects (dl_*) and the configuration schema from the shipped scripts.
''' </summary>
<Collection("Database")>
Public Class DataLoadDbTests

    ''' <summary>
    ''' The host comes from the test host environment variable and falls back to the loopback
    ''' address when it is unset. Both servers are reached on that host: PostgreSQL on port 5432 and
    ''' MariaDB on port 3306.
    ''' </summary>
    Private Shared ReadOnly Host As String = If(Environment.GetEnvironmentVariable("SAVETODB_TEST_HOST"), "127.0.0.1")
    ''' <summary>
    ''' One Excel for all tests.
    ''' </summary>
    Private Shared ReadOnly Excel As New Application

    ''' <summary>
    ''' A shared constructor runs once, before the first test of the class uses the type, so both
    ''' storage loaders point at DbSaver before any DbConnectedObjectInfo is created here.
    ''' </summary>
    Shared Sub New()
        ' As DbApp.Startup wires them.
        DbConnectedObjectInfo.StorageLoadFields = AddressOf DbSaver.LoadFields
        DbConnectedObjectInfo.StorageLoadParameters = AddressOf DbSaver.LoadParameters
    End Sub

    ''' <summary>
    ''' Returns an Excel-style connection string that starts with "ODBC;". Any server name other
    ''' than "PostgreSQL" gets the MariaDB driver and port, so a misspelt name quietly selects
    ''' MariaDB.
    ''' </summary>
    Private Shared Function ConnectionText(server As String) As String
        Return If(server = "PostgreSQL",
            "ODBC;DRIVER={PostgreSQL Unicode};SERVER=" & Host & ";PORT=5432;DATABASE=savetodb;UID=savetodb;PWD=savetodb;",
            "ODBC;DRIVER={MariaDB Unicode};SERVER=" & Host & ";PORT=3306;DATABASE=savetodb;UID=savetodb;PWD=savetodb;")
    End Function

    ''' <summary>
    ''' Runs the configuration script, then the statements.
    ''' </summary>
    Private Shared Sub Run(server As String, ParamArray statements() As String)
        ' The matching configuration script is read from the Sql folder beside the test binaries:
        ' postgresql.sql for PostgreSQL, and mysql.sql for every other server name.
        Dim script = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Sql", If(server = "PostgreSQL", "postgresql.sql", "mysql.sql")))
        ' Substring(5) cuts the five characters of "ODBC;", so OdbcConnection gets only the driver
        ' keywords.
        Using db As New OdbcConnection(ConnectionText(server).Substring(5))
            db.Open()
            ' The script is cut at every semicolon into single statements, while the caller's
            ' statements are appended whole and are not split. So the configuration schema is
            ' rebuilt before each caller's own statements run.
            For Each statement In script.Split(";"c).Concat(statements)
                ' The split leaves empty or whitespace-only pieces, for example the one after the
                ' script's last semicolon, and they are skipped rather than sent as commands.
                If String.IsNullOrWhiteSpace(statement) Then Continue For
                Using command As New OdbcCommand(statement, db)
                    ' Statements run one at a time on the same connection. The first one that
                    ' throws ends the loop and fails the calling test.
                    command.ExecuteNonQuery()
                End Using
            Next
        End Using
        ' The cache is cleared after the objects and configuration have changed, so the loads that
        ' follow are not answered from results cached before this run.
        DbLoader.ClearCache()
    End Sub

    Private Shared Sub CreateObjects(server As String)
        Dim pg = server = "PostgreSQL"
        ' This is the schema literal written into the configuration rows: 'public' on PostgreSQL,
        ' and on MariaDB the database name, which MariaDB reports as a table's schema.
        Dim s = If(pg, "'public'", "'savetodb'")
        ' The view is dropped before the table it reads from. The three rows get ids 1 to 3 (East,
        ' West, West), so dl_west has 2 rows, dl_orders_of gives 2 for West and 1 for East, and
        ' the distinct region list is East and West. Only the PostgreSQL function also returns a
        ' column named p_region. The dl rows are deleted before the inserts so every run starts
        ' alike: dl_orders gets one Actions handler that opens dl_west in a popup, p_region gets a
        ' SELECT DISTINCT value list, and amount and dl_west get English names.
        Run(server,
            "DROP VIEW IF EXISTS dl_west",
            "DROP TABLE IF EXISTS dl_orders",
            "CREATE TABLE dl_orders (id " & If(pg, "serial", "int AUTO_INCREMENT") & " PRIMARY KEY, region varchar(20) NOT NULL, amount decimal(10,2))",
            "INSERT INTO dl_orders (region, amount) VALUES ('East', 10.5), ('West', 20), ('West', 30)",
            "CREATE VIEW dl_west AS SELECT id, amount FROM dl_orders WHERE region = 'West'",
            If(pg, "DROP FUNCTION IF EXISTS dl_orders_of(varchar)", "DROP PROCEDURE IF EXISTS dl_orders_of"),
            If(pg, "CREATE FUNCTION dl_orders_of(p_region varchar) RETURNS TABLE (id int, amount numeric, p_region varchar) AS $$ SELECT id, amount, region FROM dl_orders WHERE region = $1 $$ LANGUAGE sql",
                   "CREATE PROCEDURE dl_orders_of(IN p_region varchar(20)) SELECT id, amount FROM dl_orders WHERE region = p_region"),
            "DELETE FROM xls.handlers WHERE TABLE_NAME LIKE 'dl%'",
            "DELETE FROM xls.translations WHERE TABLE_NAME LIKE 'dl%'",
            "INSERT INTO xls.handlers (TABLE_SCHEMA, TABLE_NAME, COLUMN_NAME, EVENT_NAME, HANDLER_SCHEMA, HANDLER_NAME, HANDLER_TYPE, HANDLER_CODE, TARGET_WORKSHEET) VALUES" &
                " (" & s & ", 'dl_orders', NULL, 'Actions', " & s & ", 'dl_west', NULL, NULL, '_popup')," &
                " (" & s & ", 'dl_orders_of', 'p_region', 'ParameterValues', NULL, NULL, 'CODE', 'SELECT DISTINCT region FROM dl_orders', NULL)",
            "INSERT INTO xls.translations (TABLE_SCHEMA, TABLE_NAME, COLUMN_NAME, LANGUAGE_NAME, TRANSLATED_NAME) VALUES" &
                " (" & s & ", 'dl_orders', 'amount', 'en', 'Amount (USD)'), (" & s & ", 'dl_west', NULL, 'en', 'West orders')")
    End Sub

    ''' <summary>
    ''' Binds a new info to the DbWorkbook of the given workbook, or of a new saved workbook in the
    ''' shared Excel when none is given. Only the connection and object name are set; nothing is
    ''' read from the server until LoadObjectInformation is called on the info.
    ''' </summary>
    Private Shared Function NewInfo(server As String, queryObject As String, Optional wb As Workbook = Nothing) As DbConnectedObjectInfo
        Dim info As New DbConnectedObjectInfo(DbApplication.GetDbWorkbook(If(wb, DataTestWorkbook.AddSaved(Excel))))
        info.Connection.ExcelConnectionString = ConnectionText(server)
        info.QueryObject = queryObject
        Return info
    End Function

    <Theory>
    <InlineData("PostgreSQL")>
    <InlineData("MariaDB")>
    Public Sub InsertsAndReloadsConnectedTablesInASheet(server As String)
        ' Each test recreates its objects and configuration, so it does not depend on what an
        ' earlier test left in the database.
        CreateObjects(server)
        Dim ws As Worksheet = CType(DataTestWorkbook.AddSaved(Excel).Worksheets(1), Worksheet)
        Dim insert = Function(queryObject As String, address As String)
                         Dim info = NewInfo(server, queryObject, CType(ws.Parent, Workbook))
                         Assert.True(DbLoader.LoadObjectInformation(info), DbLoader.LastMessage)
                         Dim message As String = Nothing
                         Dim sd = DbDataTable.InsertListObject(ws, address, info, False, Nothing, message)
                         Assert.True(sd IsNot Nothing, message)
                         Return sd
                     End Function

        Dim table = insert("dl_orders", "B2")
        Assert.Equal(3, table.ListObject.ListRows.Count)
        ' The header range's Value is a 2-D array, and Cast flattens it. The first header is the
        ' hidden row-number column, so id lands in C and region in D.
        Assert.Equal({"_RowNum", "id", "region"}, CType(ws.Range("B2:D2").Value, Object(,)).Cast(Of Object))
        Dim region = table.GetFieldByName("region")
        ' The value list holds each distinct region once: three rows give the two values East and
        ' West.
        Assert.True(DbLoader.LoadFieldValues(table, region, False), DbLoader.LastMessage)
        Assert.Equal({"East", "West"}, region.Values.Select(Function(v) v.Value))

        Dim routine = insert("dl_orders_of", "K2")
        ' The parameter is set through the list object's default property, the routine is reloaded
        ' with it, and the row count after the reload is returned.
        Dim reloadWith = Function(value As String)
                             routine("p_region") = value
                             Dim message As String = Nothing
                             Assert.True(DbDataTable.ReloadQuery(routine, False, False, message), message)
                             Return routine.ListObject.ListRows.Count
                         End Function
        ' West matches ids 2 and 3; East matches only id 1.
        Assert.Equal(2, reloadWith("West"))
        Assert.Equal(1, reloadWith("East"))

        Dim view = insert("dl_west", "G2")
        Assert.Equal(2, view.ListObject.ListRows.Count)
        ' The view is dropped after its table was inserted, so the next reload has nothing to
        ' read.
        Run(server, "DROP VIEW dl_west")
        ' G2:I4 covers the header and the two data rows of the view's table: row number, id and
        ' amount.
        Dim before = ws.Range("G2:I4").Value
        ' The reload fails, its message names the missing view, and the range reads exactly as
        ' before. So a failed reload leaves the sheet's cells untouched.
        Assert.False(DbDataTable.ReloadQuery(view, True, False, Nothing))
        Assert.Contains("dl_west", DbLoader.LastMessage)
        Assert.Equal(before, ws.Range("G2:I4").Value)
    End Sub

    ''' <summary>
    ''' There are three cases: a pivot table fed through a query table on either server, and, on
    ''' PostgreSQL only, one fed without a query table.
    ''' </summary>
    <Theory>
    <InlineData("PostgreSQL", False)>
    <InlineData("MariaDB", False)>
    <InlineData("PostgreSQL", True)>
    Public Sub InsertsAndReloadsAConnectedPivotTable(server As String, notUseQueryTable As Boolean)
        CreateObjects(server)
        Dim ws As Worksheet = CType(DataTestWorkbook.AddSaved(Excel).Worksheets(1), Worksheet)
        Dim info = NewInfo(server, "dl_orders", CType(ws.Parent, Workbook))
        info.TableType = DbConnectedObjectInfo.ExcelTableType.PivotTable
        info.NotUseQueryTable = notUseQueryTable
        Assert.True(DbLoader.LoadObjectInformation(info), DbLoader.LastMessage)
        Dim message As String = Nothing
        Dim sd = DbDataTable.InsertListObject(ws, "B2", info, False, Nothing, message)
        Assert.True(sd IsNot Nothing AndAlso sd.IsPivotTable, message)
        ' The fresh sheet holds no other pivot table, so the inserted one must be the first.
        Assert.Same(sd.PivotTable, ws.PivotTables(1))
        If notUseQueryTable Then
            ' The loaded rows reach the pivot cache through an ADO recordset.
            Dim rs = CType(sd.PivotTable.PivotCache.Recordset, ADODB.Recordset)
            ' All three rows of dl_orders reach the recordset.
            Assert.Equal(3, rs.Rows.Count)
        Else
            ' With a query table, the cache's command text names the source object instead.
            Assert.Contains("dl_orders", CStr(sd.PivotTable.PivotCache.CommandText))
        End If
        ' The reload succeeds whichever way the cache is fed.
        Assert.True(DbDataTable.ReloadQuery(sd, False, False, message), message)
    End Sub

    <Theory>
    <InlineData("PostgreSQL")>
    <InlineData("MariaDB")>
    Public Sub LoadsATablesMetadataAndKeepsItInTheWorkbook(server As String)
        CreateObjects(server)
        Dim wb = DataTestWorkbook.AddSaved(Excel)
        ' The workbook is given the add-in's sheets and the startup load before anything is
        ' loaded, as in the other tests that read information back from the workbook.
        DbSheets.Insert(wb)
        Galtario.ExcelEvents.ExcelEvents.LoadWorkbooksAtStartup(Excel)
        Dim info = NewInfo(server, "dl_orders", wb)
        Assert.True(DbLoader.LoadObjectInformation(info), DbLoader.LastMessage)
        Assert.Equal("TABLE", info.ObjectType.TypeName)
        ' Fields is zero-based and follows the table's column order, so Fields(1) is region, which
        ' is declared NOT NULL.
        Assert.False(info.Fields(1).IsNullable)
        ' Single also fails on extra handlers, so only the one Actions row matches dl_orders. Its
        ' type comes from dl_west being a view, and its caption from dl_west's translation row.
        Dim handler = Assert.Single(info.Handlers)
        Assert.Equal("VIEW", handler.HandlerType.TypeName)
        Assert.Equal("West orders", handler.TranslatedHandlerName)

        ' stored is never loaded from the server. With AutoLoad set, it is expected to show the
        ' same fields, keys, translated names and handler as info, taken from what the first load
        ' kept in the workbook.
        Dim stored = NewInfo(server, "dl_orders", wb)
        stored.AutoLoad = True
        For Each loaded In {info, stored}
            Assert.Equal({"id", "region", "amount"}, loaded.Fields.Select(Function(f) f.Name))
            ' id is serial on PostgreSQL and AUTO_INCREMENT on MariaDB, so it reads as both
            ' primary key and identity.
            Assert.True(loaded.Fields(0).IsPrimaryKey AndAlso loaded.Fields(0).IsIdentity)
            Assert.Equal("Amount (USD)", loaded.Fields(2).TranslatedName)
            Assert.Single(loaded.Handlers)
        Next
        Dim configurations As New List(Of Object)
        DbConfigurationInfo.LoadConfigurations(wb, configurations)
        ' The kept configurations are sorted by name before comparing, so their order in the
        ' workbook does not matter; exactly two are expected.
        Assert.Equal({"Event handlers", "Fields"}, configurations.Cast(Of DbConfigurationInfo)().Select(Function(c) c.Configuration).OrderBy(Function(c) c))
    End Sub

    ''' <summary>
    ''' The value list of a parameter (on PostgreSQL also named as a column) is loaded with the
    ''' routine's information, and read back from the workbook as the ribbon's drop-down reads it.
    ''' </summary>
    <Theory>
    <InlineData("PostgreSQL", "FUNCTION")>
    <InlineData("MariaDB", "PROCEDURE")>
    Public Sub LoadsRoutineParametersWithTheirValueListAndKeepsItInTheWorkbook(server As String, typeName As String)
        CreateObjects(server)
        Dim wb = DataTestWorkbook.AddSaved(Excel)
        DbSheets.Insert(wb)
        Galtario.ExcelEvents.ExcelEvents.LoadWorkbooksAtStartup(Excel)
        Dim info = NewInfo(server, "dl_orders_of", wb)
        Assert.True(DbLoader.LoadObjectInformation(info), DbLoader.LastMessage)
        Assert.Equal(typeName, info.ObjectType.TypeName)
        ' The value list is saved into the workbook here, so the stored info built below can read
        ' it back.
        info.SaveValues()

        Dim stored = NewInfo(server, "dl_orders_of", wb)
        stored.AutoLoad = True
        For Each loaded In {info, stored}
            ' Only input parameters are counted, because the PostgreSQL function's RETURNS TABLE
            ' columns, p_region among them, are OUT parameters in its catalog.
            Dim parameter = Assert.Single(loaded.Parameters, Function(p) p.IsInputParameter)
            Assert.Equal("p_region", parameter.Name)
            ' The keys are sorted because SELECT DISTINCT returns them in no set order.
            Assert.Equal({"East", "West"}, parameter.Values.Select(Function(v) v.Key).OrderBy(Function(k) k))
        Next
    End Sub

    ''' <summary>
    ''' Reload Table Fully keeps a routine's parameter that is also named as one of its columns.
    ''' </summary>
    <Theory>
    <InlineData("PostgreSQL")>
    <InlineData("MariaDB")>
    Public Sub ReloadsARoutineFullyWithAParameterNamedAsItsColumn(server As String)
        CreateObjects(server)
        Dim ws As Worksheet = CType(DataTestWorkbook.AddSaved(Excel).Worksheets(1), Worksheet)
        Dim info = NewInfo(server, "dl_orders_of", CType(ws.Parent, Workbook))
        Assert.True(DbLoader.LoadObjectInformation(info), DbLoader.LastMessage)
        Dim message As String = Nothing
        Dim routine = DbDataTable.InsertListObject(ws, "B2", info, False, Nothing, message)
        ' On PostgreSQL, p_region is also a result column of the function, so a parameter and a
        ' column share one name. The full reload must still take West as the parameter and return
        ' ids 2 and 3.
        routine("p_region") = "West"
        Assert.True(DbDataTable.ReloadQuery(routine, True, False, message), message)
        Assert.Equal(2, routine.ListObject.ListRows.Count)
    End Sub

    ''' <summary>
    ''' Reload Table Fully after the workbook's data language changes: a column with no row in the
    ''' new language, or in a language with no rows at all, reads as its own name.
    ''' </summary>
    <Fact>
    Public Sub ReloadsFullyInAnotherDataLanguage()
        ' Only PostgreSQL is used. English has rows for the table, name and qty; German has a row
        ' only for qty; French has none.
        Run("PostgreSQL", "DROP TABLE IF EXISTS i23_items", "CREATE TABLE i23_items (id int PRIMARY KEY, name varchar(20), qty int)",
            "DELETE FROM xls.translations WHERE TABLE_NAME = 'i23_items'",
            "INSERT INTO xls.translations (TABLE_SCHEMA, TABLE_NAME, COLUMN_NAME, LANGUAGE_NAME, TRANSLATED_NAME) VALUES" &
                " ('public', 'i23_items', NULL, 'en', 'Item list'), ('public', 'i23_items', 'name', 'en', 'Item name'), ('public', 'i23_items', 'qty', 'en', 'Quantity'), ('public', 'i23_items', 'qty', 'de', 'Menge')")
        Dim ws As Worksheet = CType(DataTestWorkbook.AddSaved(Excel).Worksheets(1), Worksheet)
        Dim dbwb = DbApplication.GetDbWorkbook(CType(ws.Parent, Workbook))
        ' The data language is English before the first load, so the inserted headers start in
        ' English.
        dbwb.DataCultureInfo = New Globalization.CultureInfo("en")
        Dim info = NewInfo("PostgreSQL", "i23_items", CType(ws.Parent, Workbook))
        Assert.True(DbLoader.LoadObjectInformation(info), DbLoader.LastMessage)
        Dim message As String = Nothing
        ' From B2, the columns are the row number in B, id in C, name in D and qty in E, so D2:E2
        ' holds the two translated headers.
        Dim sd = DbDataTable.InsertListObject(ws, "B2", info, False, Nothing, message)
        Dim headers = Function(language As String)
                          ' Each call switches the data language, reloads fully and then reads the
                          ' two headers.
                          dbwb.DataCultureInfo = New Globalization.CultureInfo(language)
                          Assert.True(DbDataTable.ReloadQuery(sd, True, False, message), message)
                          Return CType(ws.Range("D2:E2").Value, Object(,)).Cast(Of Object)
                      End Function
        Assert.Equal({"Item name", "Quantity"}, headers("en"))
        Assert.Equal("Item list", sd.ConnectedObject.TranslatedName)
        ' In German, name has no row and keeps its own name, qty becomes Menge, and the table,
        ' which has no German row, reads as i23_items.
        Assert.Equal({"name", "Menge"}, headers("de"))
        Assert.Equal("i23_items", sd.ConnectedObject.TranslatedName)
        ' French has no rows at all, so both headers fall back to their column names.
        Assert.Equal({"name", "qty"}, headers("fr"))
    End Sub

    <Theory>
    <InlineData("PostgreSQL")>
    <InlineData("MariaDB")>
    Public Sub LoadsTheDefaultQueryList(server As String)
        CreateObjects(server)
        Dim objects As New List(Of IDbObjectInfo)
        ' NewInfo is used only for its connection. "(Default)" names the query list, and "en" is
        ' the language of the translated names.
        Assert.True(DbLoader.LoadObjects(NewInfo(server, "dl_orders").Connection, "(Default)", objects, "en"), DbLoader.LastMessage)
        ' Single fails if dl_west is missing or listed twice.
        Dim west = objects.Single(Function(o) o.ObjectName = "dl_west")
        Assert.Equal("VIEW", west.ObjectType.TypeName)
        Assert.Equal("West orders", west.TranslatedName)
        Assert.Contains(objects, Function(o) o.ObjectName = "dl_orders_of")
    End Sub

    <Theory>
    <InlineData("PostgreSQL")>
    <InlineData("MariaDB")>
    Public Sub AFailureLeavesItsMessageAndABatchRunsWhole(server As String)
        CreateObjects(server)
        ' Loading a missing object returns False rather than throwing, and the message it leaves
        ' names the object.
        Assert.False(DbLoader.LoadObjectInformation(NewInfo(server, "dl_missing")))
        Assert.Contains("dl_missing", DbLoader.LastMessage)

        Dim info = NewInfo(server, "dl_orders")
        ' The first statement is valid, but the second breaks region's NOT NULL, and the batch as
        ' a whole reports Failed.
        Assert.False(DbLoader.ExecuteBatchCommands(info.Connection, {"INSERT INTO dl_orders (region) VALUES ('North')", "INSERT INTO dl_orders (region) VALUES (NULL)"}))
        Assert.Equal(DbExecuteStatus.Failed, DbLoader.LastStatus)
        ' The info is reused as a plain query: with the type QUERY, its ObjectCode is the SQL that
        ' LoadDataToArray runs.
        info.ObjectType.TypeName = "QUERY"
        info.ObjectCode = "SELECT count(*) FROM dl_orders WHERE region = 'North'"
        Dim arr(,) As Object = Nothing
        Assert.True(DbLoader.LoadDataToArray(info, arr), DbLoader.LastMessage)
        ' The count arrives as a Double. 0.0 shows that the North row from the first statement was
        ' not kept, so the batch failed as a whole.
        Assert.Equal(0.0, arr(0, 1))
    End Sub

    ''' <summary>A view's text column of formulas whose rows differ: each row keeps its own formula.</summary>
    <Theory>
    <InlineData("PostgreSQL", "=SUM(1;1),=SUM(1;1),=SUM(2;2)", "2,2,4")>
    <InlineData("PostgreSQL", "=SUM(1;1),=SUM(2;2)", "2,4")>
    Public Sub FormulaColumnRowsThatDifferKeepTheirOwnFormulas(server As String, formulas As String, values As String)
        ' The formulas use ';' between arguments so the list can be split at commas, and each ';'
        ' becomes ',' in the stored text. For example, the first "=SUM(1;1)" is stored as id 1
        ' with '=SUM(1,1)'. The view is dropped before its table.
        Run(server, "DROP VIEW IF EXISTS dl_calc_v", "DROP TABLE IF EXISTS dl_calc",
            "CREATE TABLE dl_calc (id int PRIMARY KEY, f varchar(20))", "CREATE VIEW dl_calc_v AS SELECT id, f FROM dl_calc",
            "INSERT INTO dl_calc (id, f) VALUES " & String.Join(", ", formulas.Split(","c).Select(Function(f, i) "(" & (i + 1) & ", '" & f.Replace(";", ",") & "')")))
        Dim ws As Worksheet = CType(DataTestWorkbook.AddSaved(Excel).Worksheets(1), Worksheet)
        Dim info = NewInfo(server, "dl_calc_v", CType(ws.Parent, Workbook))
        Assert.True(DbLoader.LoadObjectInformation(info), DbLoader.LastMessage)
        Dim message As String = Nothing
        Dim sd = DbDataTable.InsertListObject(ws, "B2", info, False, Nothing, message)
        Assert.True(sd IsNot Nothing, message)

        Dim column = sd.ListObject.ListColumns("f").DataBodyRange
        ' The column reads as the formulas' results joined by commas. For example, 2,2,4 shows
        ' that the third row kept =SUM(2,2) rather than taking the first row's formula.
        Assert.Equal(values, String.Join(",", CType(column.Value, Object(,)).Cast(Of Object)))
    End Sub

End Class
