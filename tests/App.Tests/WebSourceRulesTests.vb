Imports Galtario.Data
Imports Galtario.Data.Web
Imports Galtario.WebAuth
Imports Stubs.WebService

''' <summary>
''' Rules of the web and text sources: URL and macro templates, service discovery, and web tables
''' read through the web provider's ADO.NET factory.
''' </summary>
Public Class WebSourceRulesTests

    <Fact>
    Public Sub UrlTemplateExpandsEscapedValuesAndGivesThemBack()
        ' Braces hold parameters, and "Name=Value" inside them gives a default. After the first
        ' semicolon come options: Pages is listed as a parameter with default 3, while RootPath is
        ' not, because the names are exactly Symbol, Date and Pages.
        Const code As String = "http://h/q?s={Symbol=MSFT}&d={Date};RootPath=data;Pages=3"
        Dim names As New List(Of String)
        Dim defaults As New Dictionary(Of String, String)
        HttpParser.ExtractParameters(code, names, defaults)
        Assert.Equal({"Symbol", "Date", "Pages"}, names)
        Assert.Equal("MSFT", defaults("Symbol"))
        Assert.Equal("3", defaults("Pages"))

        ' With no values, Symbol takes its default MSFT and Date, having none, expands to empty
        ' text. Everything from the first semicolon on is left out of the URL.
        Assert.Equal("http://h/q?s=MSFT&d=", HttpParser.ExpandHttpQuery(code, Nothing))
        ' Values are percent-escaped: "A&B C" becomes "A%26B%20C". The date text has no character
        ' that needs escaping, so it passes through as written.
        Dim url = HttpParser.BuildQuery(code, New Dictionary(Of String, Object) From {{"Symbol", "A&B C"}, {"Date", "2024-01-31"}})
        Assert.Equal("http://h/q?s=A%26B%20C&d=2024-01-31", url)

        ' The built URL is matched against the same template and the pieces are unescaped, so each
        ' value comes back exactly as it was given.
        Dim values As New Dictionary(Of String, String)
        HttpParser.ExtractParameterValues(code, url, values)
        Assert.Equal("A&B C", values("Symbol"))
        Assert.Equal("2024-01-31", values("Date"))
    End Sub

    ''' <summary>
    ''' The cases cover a bare name, a space-separated list with a quoted comma, a parenthesized
    ''' call with a workbook-qualified name, and an unclosed quote. The last one fails the parse but
    ''' still yields the name.
    ''' </summary>
    <Theory>
    <InlineData("Macro1", True, "Macro1", "")>
    <InlineData("Macro1 x, ""y, z""", True, "Macro1", "x|y, z")>
    <InlineData("'My Book.xlsm'!Module1.Run(1, ""a"")", True, "'My Book.xlsm'!Module1.Run", "1|a")>
    <InlineData("Macro1(1, ""a)", False, "Macro1", "")>
    Public Sub MacroCallSplitsIntoNameAndParameters(commandText As String, parsed As Boolean, name As String, parameters As String)
        Dim parsedName As String = Nothing
        Dim list As New List(Of String)
        Assert.Equal(parsed, TextParser.ParseProcedureParameters(commandText, parsedName, list))
        Assert.Equal(name, parsedName)
        ' The parameters are joined with "|" for comparison, and they are checked only when the
        ' parse succeeds.
        If parsed Then Assert.Equal(parameters, String.Join("|", list))
    End Sub

    <Fact>
    Public Sub TextFileReadsQuotedCellsAndNumbersFromTheWorkbookFolder()
        ' A folder named by a GUID holds the file, so the relative name in the command text
        ' resolves against it. The finally block removes the folder.
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(folder)
        Try
            ' The row for Apple has a quoted Note containing a semicolon and doubled quotes, which
            ' reads back as: red; "sweet". The row for Pear has an empty Note. The file is written
            ' in code page 1252 to match the CodePage option.
            IO.File.WriteAllLines(IO.Path.Combine(folder, "sales.csv"), {"Name;Note;Price", "Apple;""red; """"sweet"""""";1.5", "Pear;;2"},
                                  Text.Encoding.GetEncoding(1252))
            Dim table = TextParser.LoadDataTable("sales.csv;CodePage=1252", folder)
            Assert.Equal({"Name", "Note", "Price"}, table.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName))
            Assert.Equal("red; ""sweet""", table.Rows(0)("Note"))
            ' Price comes back as a number, so it compares equal to the Double 1.5. The empty Note
            ' field reads as DBNull.
            Assert.Equal(1.5, table.Rows(0)("Price"))
            Assert.Equal(DBNull.Value, table.Rows(1)("Note"))
        Finally
            IO.Directory.Delete(folder, True)
        End Try
    End Sub

    ''' <summary>
    ''' The expected root is the path up to the OData segment. A path with no OData segment gives
    ''' the service's root "/".
    ''' </summary>
    <Theory>
    <InlineData("/odata4/Products?$top=2", "/odata4")>
    <InlineData("/odata3/Products(1)", "/odata3")>
    <InlineData("/json/products", "/")>
    Public Sub ServiceUrlIsTheNearestODataRoot(path As String, serviceRoot As String)
        Using service As New WebService()
            Assert.Equal(service.Url & serviceRoot, WebAuthClient.DiscoverServiceUrl(service.Url & path))
        End Using
    End Sub

    <Theory>
    <InlineData("/json/products", "")>
    <InlineData("/xml/products", "")>
    <InlineData("/odata4/Products", "value")>
    Public Sub WebTablesReadThroughTheWebProvider(path As String, rootPath As String)
        ' The connection string holds the base Url and RootPath, and the command text is the full
        ' URL. Only OData 4 needs RootPath "value", the key under which OData JSON puts its rows.
        Using service As New WebService(), connection = HttpDbFactory.Instance.CreateConnection()
            connection.ConnectionString = "Url=" & service.Url & ";RootPath=" & rootPath
            Using command = connection.CreateCommand()
                command.CommandText = service.Url & path
                Dim table As New DataTable()
                table.Load(command.ExecuteReader())
                Assert.Equal({"Apple", "Pear", "Plum"}, table.AsEnumerable().Select(Function(r) CStr(r("Name"))))
                ' CDbl makes the check independent of the column's data type.
                Assert.Equal(3.25, CDbl(table.Rows(2)("Price")))
            End Using
        End Using
    End Sub

End Class
