' Sends SQL commands either straight to the database or, when a "SaveToDB_SQLDebug" sheet has "On"
' in B1, into that sheet as logged rows of sheet, server, database and command. SaveToDb later
' replays logged rows that have no result yet: it finds a matching connection among the list
' objects of the named sheet, runs each command and writes the outcome into column 5.
' ExecuteNonQuery is the entry point, and the cache writer and the replay share one sheet layout,
' with commands starting at row 3.
Imports System.Globalization
Imports Galtario.Core
Imports Galtario.Data
Imports Excel = Microsoft.Office.Interop.Excel

Namespace SaveToDB
Friend NotInheritable Class DbCache
  Private Sub New()
  End Sub

#Region "Executing"
  Friend Shared Function CacheUsed(ByVal wb As Excel.Workbook) As Boolean
    If Not AddInGlobal.WorksheetExists(wb, "SaveToDB_SQLDebug") Then Return False

    ' Any other B1 value, including an empty cell, sends commands to the database.
    If CStr(CType(wb.Worksheets("SaveToDB_SQLDebug"), Excel.Worksheet).Range("B1").Value) = "On" Then
      Return True
    End If

    Return False
  End Function


  Friend Shared Function ExecuteNonQuery(ByVal ws As Excel.Worksheet, ByVal connection As DbObjectConnection, ByVal query As String, ByVal infoMessageHandler As EventHandler(Of DbInfoMessageEventArgs)) As Boolean
    If CacheUsed(CType(ws.Parent, Excel.Workbook)) Then
      Return ExecuteNonQueryToCache(ws, connection, query)
    End If

    If Not DbLoader.ExecuteNonQuery(connection, query, infoMessageHandler) Then
      ' On SQL Server, a failure whose message mentions 'TOP' after its first character leads to
      ' removing every " TOP(1)" and retrying once; the retry's result is returned.
      If connection.Provider.Server.ServerType = DbServerType.SqlServer AndAlso DbLoader.LastMessage().IndexOf("'TOP'", StringComparison.OrdinalIgnoreCase) > 0 Then
        query = query.Replace(" TOP(1)", "")
        Return DbLoader.ExecuteNonQuery(connection, query, infoMessageHandler)
      End If
      Return False
    End If
    Return True
  End Function

  Private Shared Function ExecuteNonQueryToCache(ByVal ws As Excel.Worksheet, ByVal connection As DbObjectConnection, ByVal query As String) As Boolean
    Dim app As Excel.Application = ws.Application
    Dim wsCache As Excel.Worksheet = CType(CType(ws.Parent, Excel.Workbook).Worksheets("SaveToDB_SQLDebug"), Excel.Worksheet)
    Dim beginRow As Integer = 3
    ' Appends below the used range while keeping rows 1 and 2 free; for example, a used range of 5
    ' rows gives beginRow 6.
    If wsCache.UsedRange IsNot Nothing Then beginRow = Math.Max(beginRow, wsCache.UsedRange.Rows.Count + 1)
    Dim sheet As String = ws.Name
    Dim server As String = connection.Server
    Dim database As String = connection.Database
    ' Splits on a semicolon followed by CRLF, dropping that semicolon, which is added back below;
    ' "A;\r\nB" becomes "A;" and "B;".
    Dim queries() As String = System.Text.RegularExpressions.Regex.Split(query, ";\r\n", System.Text.RegularExpressions.RegexOptions.IgnoreCase)

    ' Empty pieces are skipped, so i counts the filled rows and the target range spans only those
    ' i rows.
    Dim cache(queries.Length - 1, 3) As Object
    Dim i As Integer = 0
    For Each q As String In queries
      If Not String.IsNullOrEmpty(q) Then
        cache(i, 0) = sheet
        cache(i, 1) = server
        cache(i, 2) = database
        cache(i, 3) = q & ";"
        i += 1
      End If
    Next

    ' Events are switched off while writing so workbook event handlers do not fire, and the
    ' Finally block restores the previous setting even on error.
    Dim enableEvents As Boolean = app.EnableEvents
    If enableEvents Then app.EnableEvents = False
    Try
      With wsCache.Range(wsCache.Cells(beginRow, 1), wsCache.Cells(beginRow + i - 1, 4))
        .Value = cache
        .Rows.VerticalAlignment = Excel.XlVAlign.xlVAlignTop
        CType(.Columns(4), Excel.Range).WrapText = True
      End With
      CType(wsCache.Columns(1), Excel.Range).AutoFit()
      CType(wsCache.Columns(2), Excel.Range).AutoFit()
      CType(wsCache.Columns(3), Excel.Range).AutoFit()
    Finally
      If enableEvents Then app.EnableEvents = enableEvents
    End Try

    Return True
  End Function

  Friend Shared Sub SaveToDb(ByVal ws As Excel.Worksheet)
    Dim wb As Excel.Workbook = CType(ws.Parent, Excel.Workbook)
    Dim app As Excel.Application = ws.Application
    Dim dataRange As Excel.Range = ws.Range("B1").CurrentRegion
    ' The data block around B1 must start at row 1.
    If dataRange.Row <> 1 Then
      MsgBox(LocalizationManager.GetString("Bad worksheet data structure"), MsgBoxStyle.Exclamation)
      Exit Sub
    End If
    Dim enableEvents As Boolean = app.EnableEvents


    ' Fewer than five columns means the headers are missing; they are written on row 2 and the
    ' region is read again from A2.
    If dataRange.Columns.Count < 5 Then
      If enableEvents Then app.EnableEvents = False
      Try
        ws.Range("A2:E2").Value = New String() {"Sheet", "Server", "Database", "Command", "Executed"}
      Finally
        If enableEvents Then app.EnableEvents = enableEvents
      End Try
      dataRange = ws.Range("A2").CurrentRegion
    End If

    Dim data(dataRange.Rows.Count, dataRange.Columns.Count) As Object
    data = CType(dataRange.Value, Object(,))
    Dim con As String = String.Empty
    Dim dbOc As DbObjectConnection = Nothing

    Dim max As Integer = data.GetLength(0)
    ' Commands start at row 3, and any text in column 5, including an error message, marks a row
    ' as done, so only rows with an empty result run.
    For i As Integer = 3 To max
      If data(i, 5) Is Nothing Then
        Dim sheet As String = CStr(data(i, 1))
        Dim server As String = CStr(data(i, 2))
        Dim database As String = CStr(data(i, 3))
        Dim query As String = CStr(data(i, 4))
        Dim ncon As String = String.Format(CultureInfo.InvariantCulture, "{0} {1} {2}", sheet, server, database)
        ' The connection is looked up again only when sheet, server or database differ from the
        ' previous row.
        If con <> ncon Then
          con = ncon
          dbOc = Nothing
          If AddInGlobal.WorksheetExists(wb, sheet) Then
            dbOc = FindConnection(CType(wb.Sheets(sheet), Excel.Worksheet), server, database)
          End If
        End If

        If enableEvents Then app.EnableEvents = False
        Try
          ' A connection whose server is not marked for SaveToDB is reported the same way as a
          ' missing one.
          If dbOc Is Nothing OrElse Not dbOc.Provider.Server.IsSaveToDB Then
            CType(ws.Cells(i, 5), Excel.Range).Value = "Connection string not found"
          ElseIf Not DbLoader.ExecuteNonQuery(dbOc, query, Nothing) Then
            CType(ws.Cells(i, 5), Excel.Range).Value = DbLoader.LastMessage()
          Else
            CType(ws.Cells(i, 5), Excel.Range).Value = "Yes"
          End If
        Finally
          If enableEvents Then app.EnableEvents = enableEvents
        End Try
      End If
    Next
  End Sub

  Friend Shared Function FindConnection(ByVal ws As Excel.Worksheet, ByVal server As String, ByVal database As String) As DbObjectConnection
    Dim wb As Excel.Workbook = CType(ws.Parent, Excel.Workbook)

    ' The first list object whose server and database match, ignoring case, supplies the
    ' connection string, and the new connection is given the workbook's path.
    For Each ldso As DbListObject In DbListObjects.GetListObjects(ws)
      If String.Equals(server, ldso.Connection.Server, StringComparison.OrdinalIgnoreCase) AndAlso _
        String.Equals(database, ldso.Connection.Database, StringComparison.OrdinalIgnoreCase) Then
        Return New DbObjectConnection(wb.Path) With {.ExcelConnectionString = ldso.Connection.ExcelConnectionString}
      End If
    Next
    Return Nothing
  End Function

#End Region
End Class
End Namespace
