Imports System.Data.Odbc
Imports System.IO
Imports Galtario.Data
Imports Microsoft.Office.Interop.Excel
Imports SaveToDB

''' <summary>
''' The loader against PostgreSQL and MariaDB: metadata and configuration, object lists, data,
''' value lists, table formats and failures. Each test creates its objects (dl_*) and the
''' configuration schema from the shipped scripts.
''' </summary>
Public Class DataLoadDbTests

    Private Shared ReadOnly Host As String = If(Environment.GetEnvironmentVariable("SAVETODB_TEST_HOST"), "127.0.0.1")

    Private Shared Function ConnectionText(server As String) As String
        Return If(server = "PostgreSQL",
            "ODBC;DRIVER={PostgreSQL Unicode};SERVER=" & Host & ";PORT=5432;DATABASE=savetodb;UID=savetodb;PWD=savetodb;",
            "ODBC;DRIVER={MariaDB Unicode};SERVER=" & Host & ";PORT=3306;DATABASE=savetodb;UID=savetodb;PWD=savetodb;")
    End Function

    ''' <summary>
    ''' Runs the configuration script and the statements of the test (separated by lines holding /).
    ''' </summary>
    Private Shared Sub Run(server As String, statements As String)
        Dim script = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Sql", If(server = "PostgreSQL", "postgresql.sql", "mysql.sql")))
        Using db As New OdbcConnection(ConnectionText(server).Substring(5))
            db.Open()
            For Each statement In script.Split(";"c).Concat(statements.Split({vbLf & "/" & vbLf}, StringSplitOptions.None))
                If String.IsNullOrWhiteSpace(String.Join("", statement.Split({vbLf}, StringSplitOptions.None).Where(Function(l) Not l.TrimStart().StartsWith("--")))) Then Continue For
                Using command As New OdbcCommand(statement, db)
                    command.ExecuteNonQuery()
                End Using
            Next
        End Using
        DbLoader.ClearCache()
    End Sub

    Private Shared Function NewInfo(server As String, queryObject As String) As DbConnectedObjectInfo
        Dim info As New DbConnectedObjectInfo(New DbWorkbook(New Workbook With {.Name = "Book1", .Path = ""}))
        info.Connection.ExcelConnectionString = ConnectionText(server)
        info.QueryObject = queryObject
        Return info
    End Function

    Private Shared Function Schema(server As String) As String
        Return If(server = "PostgreSQL", "public", "savetodb")
    End Function

    Private Shared Sub CreateObjects(server As String)
        Dim s = Schema(server)
        Dim pg = server = "PostgreSQL"
        Run(server, String.Join(vbLf & "/" & vbLf,
            "DROP VIEW IF EXISTS dl_west",
            "DROP TABLE IF EXISTS dl_orders",
            "CREATE TABLE dl_orders (id " & If(pg, "serial", "int AUTO_INCREMENT") & " PRIMARY KEY, region varchar(20) NOT NULL, amount decimal(10,2))",
            "INSERT INTO dl_orders (region, amount) VALUES ('East', 10.5), ('West', 20), ('West', 30)",
            "CREATE VIEW dl_west AS SELECT id, amount FROM dl_orders WHERE region = 'West'",
            If(pg, "DROP FUNCTION IF EXISTS dl_orders_of(varchar)", "DROP PROCEDURE IF EXISTS dl_orders_of"),
            If(pg, "CREATE FUNCTION dl_orders_of(p_region varchar) RETURNS TABLE (id int, amount numeric) AS $$ SELECT id, amount FROM dl_orders WHERE region = p_region $$ LANGUAGE sql",
                   "CREATE PROCEDURE dl_orders_of(IN p_region varchar(20)) SELECT id, amount FROM dl_orders WHERE region = p_region"),
            "DELETE FROM xls.handlers WHERE TABLE_NAME LIKE 'dl%'",
            "DELETE FROM xls.translations WHERE TABLE_NAME LIKE 'dl%'",
            "INSERT INTO xls.handlers (TABLE_SCHEMA, TABLE_NAME, COLUMN_NAME, EVENT_NAME, HANDLER_SCHEMA, HANDLER_NAME, HANDLER_TYPE, TARGET_WORKSHEET)" &
                " VALUES ('" & s & "', 'dl_orders', NULL, 'Actions', '" & s & "', 'dl_west', NULL, '_popup')," &
                " ('" & s & "', 'dl_orders_of', 'p_region', 'ParameterValues', NULL, NULL, 'CODE', NULL)",
            "UPDATE xls.handlers SET HANDLER_CODE = 'SELECT DISTINCT region FROM dl_orders' WHERE EVENT_NAME = 'ParameterValues'",
            "INSERT INTO xls.translations (TABLE_SCHEMA, TABLE_NAME, COLUMN_NAME, LANGUAGE_NAME, TRANSLATED_NAME) VALUES" &
                " ('" & s & "', 'dl_orders', 'amount', 'en', 'Amount (USD)'), ('" & s & "', 'dl_west', NULL, 'en', 'West orders')"))
    End Sub

    <Theory>
    <InlineData("PostgreSQL")>
    <InlineData("MariaDB")>
    Public Sub LoadsFieldsKeysHandlersAndTranslationsOfATable(server As String)
        CreateObjects(server)
        Dim info = NewInfo(server, "dl_orders")
        Assert.True(DbLoader.LoadObjectInformation(info), DbLoader.LastMessage)

        Assert.Equal("TABLE", info.ObjectType.TypeName)
        Assert.Equal({"id", "region", "amount"}, info.Fields.Select(Function(f) f.Name))
        Assert.True(info.Fields(0).IsPrimaryKey AndAlso info.Fields(0).IsIdentity)
        Assert.False(info.Fields(1).IsNullable)
        Assert.Equal("Amount (USD)", info.Fields(2).TranslatedName)
        Dim handler = Assert.Single(info.Handlers)
        Assert.Equal("VIEW", handler.HandlerType.TypeName)
        Assert.Equal("West orders", handler.TranslatedHandlerName)
    End Sub

    <Theory>
    <InlineData("PostgreSQL", "FUNCTION")>
    <InlineData("MariaDB", "PROCEDURE")>
    Public Sub LoadsRoutineParametersWithTheirValueListAndDataForEachValue(server As String, typeName As String)
        CreateObjects(server)
        Dim info = NewInfo(server, "dl_orders_of")
        Assert.True(DbLoader.LoadObjectInformation(info), DbLoader.LastMessage)
        Assert.Equal(typeName, info.ObjectType.TypeName)
        Dim parameter = Assert.Single(info.Parameters, Function(p) p.IsInputParameter)
        Assert.Equal("p_region", parameter.Name)

        Assert.True(DbLoader.LoadValues(info, False), DbLoader.LastMessage)
        Assert.Equal({"East", "West"}, parameter.Values.Select(Function(v) v.Key).OrderBy(Function(k) k))

        Dim rows = Function(region As String)
                       info("p_region") = region
                       Dim arr(,) As Object = Nothing
                       Assert.True(DbLoader.LoadDataToArray(info, arr), DbLoader.LastMessage)
                       Return arr.GetLength(1) - 1
                   End Function
        Assert.Equal(2, rows("West"))
        Assert.Equal(1, rows("East"))
    End Sub

    <Theory>
    <InlineData("PostgreSQL")>
    <InlineData("MariaDB")>
    Public Sub LoadsTheDefaultQueryListAndAFieldsValueList(server As String)
        CreateObjects(server)
        Dim objects As New List(Of IDbObjectInfo)
        Assert.True(DbLoader.LoadObjects(NewInfo(server, "dl_orders").Connection, "(Default)", objects, "en"), DbLoader.LastMessage)
        Dim west = objects.Single(Function(o) o.ObjectName = "dl_west")
        Assert.Equal("VIEW", west.ObjectType.TypeName)
        Assert.Equal("West orders", west.TranslatedName)
        Assert.Contains(objects, Function(o) o.ObjectName = "dl_orders_of")

        Dim info = NewInfo(server, "dl_orders")
        Assert.True(DbLoader.LoadObjectInformation(info), DbLoader.LastMessage)
        Dim region = info.GetFieldByName("region")
        Assert.True(DbLoader.LoadFieldValues(info, region, False), DbLoader.LastMessage)
        Assert.Equal({"East", "West"}, region.Values.Select(Function(v) v.Value))
    End Sub

    <Theory>
    <InlineData("PostgreSQL")>
    <InlineData("MariaDB")>
    Public Sub SavesAndLoadsATableFormat(server As String)
        CreateObjects(server)
        Dim connection = NewInfo(server, "dl_orders").Connection
        Assert.True(DbLoader.SaveTableFormat(connection, "dl_orders", "<table a=''x''/>"), DbLoader.LastMessage)
        Dim xml As String = Nothing
        Assert.True(DbLoader.LoadTableFormat(connection, "dl_orders", xml), DbLoader.LastMessage)
        Assert.Equal("<table a='x'/>", xml)
        Dim objects As New List(Of String)
        Assert.True(DbLoader.LoadObjectsWithTableFormats(connection, objects))
        Assert.Contains(Schema(server) & ".dl_orders", objects)
    End Sub

    <Theory>
    <InlineData("PostgreSQL")>
    <InlineData("MariaDB")>
    Public Sub AFailureLeavesItsMessage(server As String)
        CreateObjects(server)
        Assert.False(DbLoader.LoadObjectInformation(NewInfo(server, "dl_missing")))
        Assert.Contains("dl_missing", DbLoader.LastMessage)

        Dim info = NewInfo(server, "dl_orders")
        info.ObjectType.TypeName = "QUERY"
        info.ObjectCode = "SELECT no_such_column FROM dl_orders"
        Dim arr(,) As Object = Nothing
        Assert.False(DbLoader.LoadDataToArray(info, arr))
        Assert.Contains("no_such_column", DbLoader.LastMessage)
        Assert.Equal(DbExecuteStatus.Failed, DbLoader.LastStatus)
        Assert.False(DbLoader.ExecuteBatchCommands(info.Connection, {"INSERT INTO dl_orders (region) VALUES ('North')", "INSERT INTO dl_orders (region) VALUES (NULL)"}))
        info.ObjectCode = "SELECT count(*) FROM dl_orders WHERE region = 'North'"
        info.ResetCommandText()
        Assert.True(DbLoader.LoadDataToArray(info, arr), DbLoader.LastMessage)
        Assert.Equal(0.0, arr(0, 1))
    End Sub

End Class
