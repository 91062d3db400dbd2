Imports Galtario.Data
Imports Excel = Microsoft.Office.Interop.Excel

Namespace SaveToDB

    ''' <summary>
    ''' Finds connection data in a workbook: its database query tables, the connections of its
    ''' tables, its pivot tables and the SaveToDB_ named cells of a sheet.
    ''' </summary>
    Friend NotInheritable Class DbExcelObjectTools

        Private Sub New()
        End Sub

        ''' <summary>
        ''' True when a table or pivot table of the workbook reads a database (ODBC or OLE DB).
        ''' </summary>
        Friend Shared Function HasDatabaseQueryTables(ByVal wb As Excel.Workbook) As Boolean
            For Each ws As Excel.Worksheet In wb.Worksheets
                For Each lo As Excel.ListObject In ws.ListObjects
                    If lo.HasDatabaseQueryTable() Then Return True
                Next
                For Each pt As Excel.PivotTable In ws.PivotTables()
                    If pt.HasDatabaseQueryTable() Then Return True
                Next
            Next
            Return False
        End Function

        ''' <summary>
        ''' Takes the connection string of a workbook table on the same server, keeping the chosen
        ''' database; False when there is none.
        ''' </summary>
        Friend Shared Function FindServerConnectionString(ByVal wb As Excel.Workbook, ByVal connection As DbObjectConnection) As Boolean
            For Each sd In DbListObjects.GetListObjects(wb)
                If Not DbObjectConnection.ServerEquals(connection, sd.Connection) Then Continue For
                Dim database = connection.Database
                connection.ExcelConnectionString = sd.Connection.ExcelConnectionString
                If Not String.IsNullOrEmpty(database) Then connection.Database = database
                Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Takes the password of a workbook table on the same server with the same user name.
        ''' </summary>
        Friend Shared Sub FindUserPassword(ByVal wb As Excel.Workbook, ByVal connection As DbObjectConnection)
            For Each sd In DbListObjects.GetListObjects(wb)
                If DbObjectConnection.ServerEquals(connection, sd.Connection) AndAlso
                    String.Equals(connection.UserName, sd.Connection.UserName, StringComparison.OrdinalIgnoreCase) AndAlso
                    Not String.IsNullOrEmpty(sd.Connection.Password) Then
                    connection.ExcelConnectionString = DbConnectionStrings.ChangePassword(connection.ExcelConnectionString, sd.Connection.Password)
                    Return
                End If
            Next
        End Sub

        ''' <summary>
        ''' The provider of a workbook table on that kind of server and server; else the ODBC
        ''' provider of PostgreSQL or MariaDB, or the SQL Server OLE DB provider.
        ''' </summary>
        Friend Shared Function FindProvider(ByVal wb As Excel.Workbook, ByVal serverType As DbServerType, ByVal server As String) As DbProvider
            For Each sd In DbListObjects.GetListObjects(wb)
                If sd.Connection.Provider.Server.ServerType = serverType AndAlso
                    String.Equals(sd.Connection.Server, server, StringComparison.OrdinalIgnoreCase) Then
                    Return sd.Connection.Provider
                End If
            Next
            Select Case serverType
                Case DbServerType.PostgreSQL
                    Return DbProviders.PostgreSqlOdbcProvider
                Case DbServerType.MySQL
                    Return DbProviders.MariaDbOdbcProvider
                Case Else
                    Return DbProviders.SqlServerOleDbProvider
            End Select
        End Function

        ''' <summary>
        ''' Takes the connection and command text of the first database pivot table of the sheet.
        ''' </summary>
        Friend Shared Sub FindFirstPivotConnectionData(ByVal ws As Excel.Worksheet, ByVal info As DbConnectedObjectInfo)
            For Each pt As Excel.PivotTable In ws.PivotTables()
                If Not pt.HasDatabaseQueryTable() Then Continue For
                Dim cache As Excel.PivotCache = pt.PivotCache
                info.Connection.ExcelConnectionString = cache.Connection.ToString()
                info.CommandText = cache.CommandText.ToString()
                Return
            Next
        End Sub

        ''' <summary>
        ''' Takes the connection string, file name and command text from the SaveToDB_ named cells
        ''' of the sheet that have a value. No named cell gives an address, so startAddress is left
        ''' as it is.
        ''' </summary>
        Friend Shared Sub LoadObjectDataFromNamedCells(ByVal ws As Excel.Worksheet, ByVal info As DbConnectedObjectInfo, ByRef startAddress As String)
            Dim connectionString = NamedCellText(ws, "SaveToDB_ConnectionString")
            If connectionString IsNot Nothing Then info.Connection.ExcelConnectionString = connectionString
            Dim fileName = NamedCellText(ws, "SaveToDB_FileName")
            If fileName IsNot Nothing Then info.Connection.FileName = fileName
            Dim commandText = NamedCellText(ws, "SaveToDB_CommandText")
            If commandText IsNot Nothing Then info.CommandText = commandText
        End Sub

        Private Shared Function NamedCellText(ByVal ws As Excel.Worksheet, ByVal name As String) As String
            If Not DbNamedCells.HasNamedCell(ws, name) Then Return Nothing
            Dim value = ws.Range(name).Value
            If value Is Nothing OrElse String.IsNullOrEmpty(value.ToString()) Then Return Nothing
            Return value.ToString()
        End Function

    End Class

End Namespace
