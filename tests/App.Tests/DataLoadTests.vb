Imports Galtario.Data

Public Class DataLoadTests

#Region "DbSqlParser"

    ''' <summary>
    ''' A bare name is a VIEW of itself, and one schema-qualified table in FROM gives VIEW. A call
    ''' in FROM or in the select list gives FUNCTION, and an ODBC call escape or EXEC gives
    ''' PROCEDURE. A join, or an unqualified table with a &gt; comparison, gives QUERY and no
    ''' object. The ')' in 'a)' is inside a string and does not close the argument list.
    ''' </summary>
    <Theory>
    <InlineData("dbo.t", "VIEW", "dbo.t")>
    <InlineData("SELECT ""a"", b FROM s.t WHERE c = 'x' AND d IS NULL", "VIEW", "s.t")>
    <InlineData("SELECT * FROM s.f(1, 'a)')", "FUNCTION", "s.f")>
    <InlineData("{call db.p(1)}", "PROCEDURE", "db.p")>
    <InlineData("SELECT db.f(1, 'x')", "FUNCTION", "db.f")>
    <InlineData("EXEC dbo.p @a = 1", "PROCEDURE", "dbo.p")>
    <InlineData("SELECT a FROM t JOIN u ON t.id = u.id", "QUERY", Nothing)>
    <InlineData("SELECT * FROM t WHERE a > 1", "QUERY", Nothing)>
    Public Sub ObjectAndTypeComeFromCommandText(commandText As String, objectType As String, queryObject As String)
        Assert.Equal(objectType, DbSqlParser.GetObjectTypeFromCommandText(commandText))
        Assert.Equal(queryObject, DbSqlParser.GetQueryObjectFromCommandText(commandText))
    End Sub

    ''' <summary>
    ''' Quoted values lose their quotes and doubled quotes, and IS NULL and IS NOT NULL give NULL
    ''' and NOT NULL. Call arguments are keyed by their 1-based position, a comma inside a string
    ''' stays in the value, and a typed literal keeps only its text.
    ''' </summary>
    <Theory>
    <InlineData("SELECT * FROM t WHERE a = 'O''Neil' AND b = -5 AND c IS NULL AND d IS NOT NULL", "a=O'Neil;b=-5;c=NULL;d=NOT NULL")>
    <InlineData("CALL p(1, 'x, y')", "1=1;2=x, y")>
    <InlineData("SELECT * FROM f(a => DATE '2024-01-31')", "a=2024-01-31")>
    Public Sub QueryValuesComeFromWhereClauseAndCallArguments(commandText As String, expected As String)
        Dim values As New Dictionary(Of String, String)
        DbSqlParser.ExtractQueryValues(commandText, values)
        Assert.Equal(expected, String.Join(";", values.Select(Function(v) v.Key & "=" & v.Value)))
    End Sub

    <Fact>
    Public Sub SelectFieldsAreUnquotedNamesAndAliases()
        Dim fields As New List(Of String)
        ' Both calls add to the same list. SELECT * adds nothing, a table qualifier is dropped,
        ' and an expression is named by its alias.
        DbSqlParser.ParseSelectFields("SELECT ""a"", t.b, c + 1 AS d FROM t", fields)
        DbSqlParser.ParseSelectFields("SELECT * FROM t", fields)
        Assert.Equal({"a", "b", "d"}, fields)
    End Sub

    <Fact>
    Public Sub CodeParametersSkipStringsAndCommentsAndGiveBackTheirValues()
        Const code As String = "SELECT * FROM t WHERE a = @a AND b = '@x' AND c = @c -- @y"
        Dim names As New List(Of String)
        ' The '@x' inside a string and the @y after -- are skipped, and the names come back
        ' without the @.
        DbSqlParser.ExtractParameters(code, "@\w+", names, New Dictionary(Of String, String))
        Assert.Equal({"a", "c"}, names)

        Dim values As New Dictionary(Of String, String)
        ' Values are read by matching the code against its filled-in text at each parameter:
        ' 'it''s' yields it's, and 7 comes back as text.
        DbSqlParser.ExtractParameterValues(code, "@\w+", "SELECT * FROM t WHERE a = 'it''s' AND b = '@x' AND c = 7 -- @y", values)
        Assert.Equal("it's", values("a"))
        Assert.Equal("7", values("c"))
    End Sub

    <Theory>
    <InlineData("dbo.""my table""", False)>
    <InlineData("UPDATE t SET a = 1", True)>
    <InlineData("p;", True)>
    Public Sub SqlCodeIsTextBeyondAnObjectName(text As String, isCode As Boolean)
        ' A quoted, schema-qualified name is still an object name, while a statement, or a name
        ' ended by a semicolon, counts as code.
        Assert.Equal(isCode, DbSqlParser.IsSqlCode(text))
    End Sub

#End Region

End Class
