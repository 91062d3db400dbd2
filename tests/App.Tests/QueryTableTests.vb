Imports Galtario.ExcelCore
Imports Microsoft.Office.Interop.Excel

Public Class QueryTableTests

    Private Shared ReadOnly Host As String = If(Environment.GetEnvironmentVariable("SAVETODB_TEST_HOST"), "127.0.0.1")

    <Theory>
    <InlineData("ODBC;Driver={{PostgreSQL Unicode}};Server={0};Port=5432;Database=savetodb;Uid=savetodb;Pwd=savetodb")>
    <InlineData("ODBC;Driver={{MariaDB Unicode}};Server={0};Port=3306;Database=savetodb;User=savetodb;Password=savetodb")>
    Public Sub RefreshFillsTheTableWithTheQueryResultAndResizesItForTheNextResult(connection As String)
        Dim ws As Worksheet = CType(New Application().Workbooks.Add().ActiveSheet, Worksheet)
        ' A value below the table shows whether refreshes shift the cells under it.
        ws.Range("B10").Value = "below"
        ' String.Format puts Host in; the doubled braces in InlineData are its escape, so the
        ' driver name keeps single braces.
        Dim lo As ListObject = ws.ListObjects.Add(XlListObjectSourceType.xlSrcExternal, ExcelFunctions.StringToArray(String.Format(connection, Host)), , XlYesNoGuess.xlGuess, ws.Range("B2"))
        Dim refreshed As New List(Of Boolean)
        AddHandler lo.QueryTable.AfterRefresh, Sub(success) refreshed.Add(success)
        lo.QueryTable.CommandText = "SELECT 1 AS id, 'a' AS name UNION ALL SELECT 2, 'b' UNION ALL SELECT 3, 'c'"

        ' False refreshes synchronously, so the results are in place when the asserts run.
        lo.QueryTable.Refresh(False)

        Assert.True(lo.HasDatabaseQueryTable())
        Assert.Equal({"id", "name"}, lo.HeaderList())
        Assert.Equal("$B$2:$C$5", lo.Range.Address)
        Assert.Equal({"c"}, {ws.Range("C5").Value})
        ' The refresh inserted rows rather than overwriting: the value moved from B10 to B12 as
        ' the table grew to B2:C5.
        Assert.Equal("below", ws.Range("B12").Value)

        lo.QueryTable.CommandText = "SELECT 'x' AS name WHERE 1 = 0"
        lo.QueryTable.Refresh(False)

        Assert.Null(lo.DataBodyRange)
        Assert.Equal({"name"}, lo.HeaderList())
        ' An empty result leaves only the header, and the removed rows bring the value back to
        ' B10.
        Assert.Equal("below", ws.Range("B10").Value)
        Assert.Equal({True, True}, refreshed)
    End Sub

End Class
