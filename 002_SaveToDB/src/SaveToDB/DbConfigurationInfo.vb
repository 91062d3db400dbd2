Imports System.Text.RegularExpressions
Imports Excel = Microsoft.Office.Interop.Excel

Namespace SaveToDB

    ''' <summary>
    ''' One configuration loaded from a database and kept in the workbook (fields, parameters,
    ''' event handlers, value lists or the objects of a query list), a row of the Loaded
    ''' Configurations tab of the workbook information.
    ''' </summary>
    Friend Class DbConfigurationInfo

        ''' <summary>
        ''' The storage keys DbSaver writes: "&lt;what&gt; of [query ]object [&lt;database&gt;.&lt;object&gt;]
        ''' [parameter [...]] [with [...]] on server [&lt;server key&gt;]".
        ''' </summary>
        Private Shared ReadOnly KeyRegex As New Regex(
            "^(?<configuration>.+?) of (?:query )?object \[(?<database>""[^""]*""|[^.]*)\.(?<object>.*?)\].*? on server \[(?<server>.*)\]$")

        Public Property Server As String
        Public Property Database As String
        Public Property UserName As String
        Public Property Configuration As String
        Public Property QueryObject As String

        ''' <summary>
        ''' Adds a row per configuration stored in the workbook, with the user name of a workbook
        ''' table connected to the same server and database.
        ''' </summary>
        Friend Shared Sub LoadConfigurations(ByVal wb As Excel.Workbook, ByVal list As IList)
            If Not AddInGlobal.AddInEnabled(wb) Then Return

            Dim tables = DbListObjects.GetListObjects(wb)
            For Each key In Galtario.ExcelStorage.WorkbookAsDB.GetListNameList(wb, "SaveToDB_Data", "")
                Dim m = KeyRegex.Match(key)
                If Not m.Success Then Continue For
                Dim item As New DbConfigurationInfo With {
                    .Configuration = m.Groups("configuration").Value,
                    .Server = m.Groups("server").Value,
                    .Database = m.Groups("database").Value.Trim(""""c),
                    .QueryObject = m.Groups("object").Value}
                Dim table = tables.FirstOrDefault(Function(sd) sd.Connection.ServerKey = item.Server AndAlso sd.Connection.DatabaseKey = m.Groups("database").Value)
                If table IsNot Nothing Then item.UserName = table.Connection.UserName
                list.Add(item)
            Next
        End Sub

    End Class

End Namespace
