Imports Galtario.Data

<Collection("Database")>
Public Class DataConnectionTests

    ''' <summary>
    ''' The environment variable picks the database host; without it the loopback address is used.
    ''' </summary>
    Private Shared ReadOnly Host As String = If(Environment.GetEnvironmentVariable("SAVETODB_TEST_HOST"), "127.0.0.1")

    ''' <summary>
    ''' Each text must come back unchanged after parsing. Braces let a password hold ";" ("p;w"). A
    ''' DSN gives no server or database. An MSOLAP provider gives no ProviderID. A prefix that is
    ''' neither ODBC nor OLEDB is itself the provider ID. Integrated Security=SSPI sets
    ''' IntegratedSecurity.
    ''' </summary>
    <Theory>
    <InlineData("OLEDB;Provider=SQLOLEDB.1;Data Source=.\SQLEXPRESS;Initial Catalog=Sales;Integrated Security=SSPI;", "Provider=SQLOLEDB", ".\SQLEXPRESS", "Sales", Nothing, Nothing, True)>
    <InlineData("ODBC;DRIVER={PostgreSQL Unicode};SERVER=db1;PORT=5433;DATABASE=shop;UID=alice;PWD={p;w};", "Driver={PostgreSQL Unicode}", "db1", "shop", "alice", "p;w", False)>
    <InlineData("ODBC;DSN=Warehouse;UID=bob;PWD=x;", "DSN=Warehouse", Nothing, Nothing, "bob", "x", False)>
    <InlineData("OLEDB;Provider=MSOLAP;Data Source=olap1;Initial Catalog=Cube;", Nothing, "olap1", "Cube", Nothing, Nothing, False)>
    <InlineData("System.Data.SqlClient;Data Source=srv;Initial Catalog=db;User ID=u;Password=p;", "System.Data.SqlClient", "srv", "db", "u", "p", False)>
    Public Sub ParsesAndRebuildsExcelConnectionText(text As String, providerId As String, server As String, database As String,
                                                    userName As String, password As String, integratedSecurity As Boolean)
        Dim connection As New DbObjectConnection("/books")
        connection.ExcelConnectionString = text
        Assert.Equal(providerId, connection.Provider.ProviderID)
        Assert.Equal(server, connection.Server)
        Assert.Equal(database, connection.Database)
        Assert.Equal(userName, connection.UserName)
        Assert.Equal(password, connection.Password)
        Assert.Equal(integratedSecurity, connection.IntegratedSecurity)
        Assert.Equal(text, connection.ExcelConnectionString)
    End Sub

    <Fact>
    Public Sub ChangesKeepOtherValuesAndFollowTheProvider()
        Dim connection As New DbObjectConnection("/books")
        connection.ExcelConnectionString = "ODBC;DRIVER={MariaDB Unicode};SERVER=db1;PORT=3307;DATABASE=a;UID=u;"
        ' Setting Database and Password edits DATABASE in place and appends PWD, since it was
        ' absent, while the driver, server, port and user stay put.
        connection.Database = "b"
        connection.Password = "secret"
        Assert.Equal("ODBC;DRIVER={MariaDB Unicode};SERVER=db1;PORT=3307;DATABASE=b;UID=u;PWD=secret;", connection.ExcelConnectionString)
        ' A MariaDB ODBC driver maps to the MySQL server type.
        Assert.Equal(DbServerType.MySQL, connection.Provider.Server.ServerType)

        ' Changing the provider rewrites the same values under OLE DB names (SERVER to Data
        ' Source, DATABASE to Initial Catalog, UID to User ID, PWD to Password) and drops the
        ' port. ConnectionString is the same text without the "OLEDB;" prefix.
        connection.Provider = DbProviders.SqlServerOleDbProvider
        Assert.Equal("OLEDB;Provider=SQLOLEDB;Data Source=db1;Initial Catalog=b;User ID=u;Password=secret;", connection.ExcelConnectionString)
        Assert.Equal("Provider=SQLOLEDB;Data Source=db1;Initial Catalog=b;User ID=u;Password=secret;", connection.ConnectionString)
    End Sub

    ''' <summary>
    ''' The cases expect "." to stay as the server key, an ODBC PostgreSQL server to become
    ''' type.server, a DSN to become Unknown.DSN=name, and a database name with a dot to be quoted.
    ''' "." and localhost count as local, while a DSN does not.
    ''' </summary>
    <Theory>
    <InlineData("OLEDB;Provider=SQLOLEDB;Data Source=.;Initial Catalog=Sales;Integrated Security=SSPI;", ".", "Sales", True)>
    <InlineData("ODBC;DRIVER={PostgreSQL Unicode};SERVER=localhost;DATABASE=my.db;UID=u;", "PostgreSQL.localhost", """my.db""", True)>
    <InlineData("ODBC;DSN=Warehouse;DATABASE=w;UID=u;", "Unknown.DSN=Warehouse", "w", False)>
    Public Sub BuildsStorageKeys(text As String, serverKey As String, databaseKey As String, isLocalhost As Boolean)
        Dim connection As New DbObjectConnection("/books") With {.ExcelConnectionString = text}
        Assert.Equal(serverKey, connection.ServerKey)
        Assert.Equal(databaseKey, connection.DatabaseKey)
        Assert.Equal(isLocalhost, connection.IsLocalhost)
    End Sub

    <Fact>
    Public Sub ProtectsAndRestoresThePasswordOfAConnection()
        Dim text = "ODBC;DRIVER={PostgreSQL Unicode};SERVER=db1;UID=u;PWD=secret;"
        Dim protectedText = SaveToDB.PasswordProtection.ProtectConnectionString(text)
        ' Everything up to PWD= is kept, and the password is replaced by text starting with
        ' savetodb@. Unprotecting gives back the original text exactly.
        Assert.StartsWith("ODBC;DRIVER={PostgreSQL Unicode};SERVER=db1;UID=u;PWD=savetodb@", protectedText)
        Assert.Equal(text, SaveToDB.PasswordProtection.UnprotectConnectionString(protectedText))
    End Sub

    ''' <summary>
    ''' Expected quoting per server: brackets are dropped around a plain name and kept around one
    ''' with a space, Sqlite drops the main schema, and the canonic form removes all quoting.
    ''' </summary>
    <Theory>
    <InlineData("SqlServer", "[dbo].[Order Details]", "dbo.[Order Details]", "dbo.Order Details")>
    <InlineData("PostgreSQL", "public.""Orders""", "public.""Orders""", "public.Orders")>
    <InlineData("MySQL", "`shop`.`order items`", "shop.`order items`", "shop.order items")>
    <InlineData("Sqlite", "main.orders", "orders", "orders")>
    Public Sub QuotesQueryObjectsPerServer(serverType As String, text As String, queryObject As String, canonic As String)
        Dim info As New DbObjectInfo
        info.SetQueryObject(text)
        Dim server As New DbServer(CType([Enum].Parse(GetType(DbServerType), serverType), DbServerType))
        Assert.Equal(queryObject, server.GetQueryObject(info.ObjectSchema, info.ObjectName))
        Assert.Equal(canonic, server.GetCanonicObject(queryObject))
    End Sub

    ''' <summary>
    ''' This needs live PostgreSQL and MariaDB servers on their default ports at the test host.
    ''' </summary>
    <Theory>
    <InlineData("PostgreSQL Unicode", "5432")>
    <InlineData("MariaDB Unicode", "3306")>
    Public Sub OpensOdbcConnectionsAndKeepsOneOpen(driver As String, port As String)
        Dim connection As New DbObjectConnection(Nothing)
        connection.ExcelConnectionString = "ODBC;DRIVER={" & driver & "};SERVER=" & Host & ";PORT=" & port & ";DATABASE=savetodb;"
        connection.UserName = "savetodb"
        connection.Password = "savetodb"
        ' The credentials check passes once both a user name and a password are set.
        Assert.True(connection.IsDatabaseCredentialsOk)

        ' With KeepConnectionOpened, Close leaves the connection open, so the next Open returns
        ' the same object, and turning the flag off closes it. The flag is shared, so Finally
        ' resets it even when an assertion fails.
        DbSqlConnect.KeepConnectionOpened = True
        Try
            Dim first = DbSqlConnect.Open(connection)
            Using command = DbSqlConnect.CreateCommand(first, "SELECT 41 + 1")
                Assert.Equal(42, Convert.ToInt32(command.ExecuteScalar()))
            End Using
            DbSqlConnect.Close(first)
            Assert.Same(first, DbSqlConnect.Open(connection))
            DbSqlConnect.KeepConnectionOpened = False
            Assert.Equal(System.Data.ConnectionState.Closed, first.State)
        Finally
            DbSqlConnect.KeepConnectionOpened = False
        End Try
    End Sub

End Class
