Imports System.Globalization
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop.Excel

Namespace SaveToDB
''' <summary>
''' Shared methods for saving query to a database table in connection wizard, manual and format spreadhseet.
''' </summary>
Public NotInheritable Class DbDataTableInsert

''' <summary>
''' ADO DataTypeEnum values passed to Fields.Append.
''' </summary>
Private Const adVarChar As Integer = 200
Private Const adVariant As Integer = 12
Private Const adDate As Integer = 7
Private Const adDouble As Integer = 5
Private Const adInteger As Integer = 3

''' <summary>
''' Only shared members; the class is never instantiated.
''' </summary>
Private Sub New()
End Sub

Private Const MinDateTime As Date = #1/1/1900#

''' <summary>
''' An existing table keeps its own name. Otherwise the sheet name without "-", " ", "(" and ")" is
''' suffixed with "_Table" and a counter, for example "Sales (2)" gives "Sales2_Table1", then
''' "Sales2_Table2" when that is taken.
''' </summary>
Private Shared Function FindDataTableName(ByVal cell As Range) As String
  Dim lo As ListObject = cell.ListObject

  ' Does the listobject exist?
  If lo IsNot Nothing Then
    Return lo.DisplayName
  End If

  Dim ws As Worksheet = cell.Worksheet
  Dim dataTableNameBase As String = ws.Name.Replace("-", "").Replace(" ", "").Replace("(", "").Replace(")", "")
  Const dataTableBase As String = "_Table"

  On Error Resume Next
  Dim tableNames As New HashSet(Of String)
  For i As Integer = 1 To ws.ListObjects.Count
    tableNames.Add(ws.ListObjects.Item(i).Name)
  Next

  ' Arbitrary large upper limit should do there
  For dataTableCount As Integer = 1 To 100000
    Dim candidateTabName As String = String.Format(CultureInfo.InvariantCulture, "{0}{1}{2}", dataTableNameBase, dataTableBase, dataTableCount)
    If Not tableNames.Contains(candidateTabName) Then
      Return candidateTabName
    End If
  Next

  ' This should never occur!
  Return String.Concat(dataTableNameBase, dataTableBase)
End Function

Private Shared Function FindPivotTableName(ByVal cell As Range) As String
  ' On Error Resume Next lets a failed lookup of an unused name continue instead of raising.
  On Error Resume Next
  Dim result As PivotTable = cell.GetPivotTable()
  If result IsNot Nothing Then
    Return result.Name
  End If

  Dim ws As Worksheet = cell.Worksheet
  Dim pivotTableNameBase As String = ws.Name.Replace("-", "").Replace(" ", "").Replace("(", "").Replace(")", "")
  Const pivotTableBase As String = "_PivotTable"

  ' Arbitrary large upper limit should do there
  For pivotTableCount As Integer = 1 To 100000
    Dim candidateTabName As String = String.Format(CultureInfo.InvariantCulture, "{0}{1}{2}", pivotTableNameBase, pivotTableBase, pivotTableCount)
    result = Nothing
    result = ws.PivotTables(candidateTabName)
    If result Is Nothing Then
      Return candidateTabName
    End If
  Next

  ' This should never occur!
  Return String.Concat(pivotTableNameBase, pivotTableBase)
End Function

''' <summary>
''' Returns True only when connectionString was rewritten. fileName may be set even when False is
''' returned, and any exception also yields False.
''' </summary>
Friend Shared Function IsExpandedConnectionString(ByRef connectionString As String, ByVal currentDirectory As String, ByRef fileName As String) As Boolean
  If String.IsNullOrEmpty(currentDirectory) Then
    Return False
  End If

  If connectionString.StartsWith("ODBC;", StringComparison.Ordinal) Then
    ' Test if connected to an SQLite database
    If connectionString.IndexOf("Driver=SQLite3", StringComparison.OrdinalIgnoreCase) >= 0 OrElse connectionString.IndexOf("Driver={SQLite3", StringComparison.OrdinalIgnoreCase) >= 0 OrElse connectionString.IndexOf("DSN=SQLite3", StringComparison.OrdinalIgnoreCase) >= 0 Then
      Try
        fileName = Galtario.Data.DbConnectionStrings.Database(connectionString)
        If String.IsNullOrEmpty(IO.Path.GetDirectoryName(fileName)) OrElse Not IO.File.Exists(fileName) Then
          ' A relative database file is resolved against the workbook folder, given in
          ' currentDirectory.
          Dim tempPath As String = IO.Path.Combine(currentDirectory, fileName)
          If IO.File.Exists(tempPath) Then
            ' The file name is matched as a trailing value or as a value ended by ";", so a name
            ' that also appears inside another value is not replaced.
            If connectionString.EndsWith(fileName, StringComparison.Ordinal) Then
              connectionString = connectionString.Replace("=" & fileName, "=" & tempPath)
            Else
              connectionString = connectionString.Replace("=" & fileName & ";", "=" & tempPath & ";")
            End If

            Return True
          End If
        End If
      Catch e As Exception
        ' Ignore
      End Try
    End If
  End If

  Return False
End Function

Friend Shared Sub CreateQueryDataTable(ByVal ws As Worksheet, ByVal address As String, ByVal connectionString As String,
                                       ByVal commandText As String, ByVal name As String, ByVal rowNumbers As Boolean, ByVal encryptPasswords As Boolean)
  Dim app As Application = ws.Application
  Dim range As Range = ws.Range(address).Cells(1, 1)
  Dim lo As ListObject = range.ListObject

  Dim dataTableName As String = FindDataTableName(range)

  If lo IsNot Nothing Then
    ' Delete the data table

    ' The AutoFilter might show only some of the rows.
    ' When deleting a ListObject all rows get deleted.
    ' So show a unfiltered table first.
    Try
      ' This must run before the delete.
      ws.ShowAllData()
    Catch e As COMException
      ' No need to show all data when it cannot
    End Try

    ' The new table is placed at the old table's top-left cell, even when the given address points
    ' inside it.
    Dim r As Range = lo.Range
    range = r.Cells(1, 1)

    lo.Delete()

    lo = Nothing

    ' This resets the widths and visibility of the columns the deleted table occupied.
    r.UseStandardWidth = True
    r.EntireColumn.Hidden = False
  End If

  Dim book As Workbook = ws.Parent
  Dim originalConnectionString As String = connectionString
  Dim fileName As String = Nothing

  IsExpandedConnectionString(connectionString, book.Path, fileName)

  Dim oldEnableEvents As Boolean = app.EnableEvents
  app.EnableEvents = False
  Try
    ' Work with Excel bug to prevent showing the filename of the connectionstring during progress refresh
    ' Apparently when creating the table with a complete connectionstring, the connectionstring is added to the recent used file list.
    lo = ws.ListObjects.Add(SourceType:=XlListObjectSourceType.xlSrcExternal, Source:=Galtario.ExcelCore.ExcelFunctions.StringToArray(connectionString), XlListObjectHasHeaders:=XlYesNoGuess.xlGuess, Destination:=range)

    ' Set the table name
    Try
      lo.DisplayName = If(String.IsNullOrEmpty(name), dataTableName, name)
    Catch e As COMException
      ' Ignore
    End Try

    With lo.QueryTable
      ' Set the commandtext
      .CommandText = commandText

      ' Set the query type (might be SQL or something else)
      .CommandType = Galtario.ExcelCore.ExcelFunctions.CommandTextToCommandType(commandText)

      ' Keep the (encrypted) password in the saveto (cached) version
      .SavePassword = True

      ' Keep or don't keep the row numbers
      .RowNumbers = rowNumbers

      ' Keep the column info
      .PreserveColumnInfo = True
      .PreserveFormatting = True
      .AdjustColumnWidth = False
    End With

    DbListObject.IsMyUpdating = True
    Try
      ' The refresh runs in the foreground, so the table is filled before the print area below is
      ' computed. IsMyUpdating is reset in Finally even when the refresh throws.
      lo.QueryTable.Refresh(False)
    Finally
      DbListObject.IsMyUpdating = False
    End Try

    ' Restore the connection for the querydef to the correct connectionstring.
    ' The connectionstring stored in the ListObject might be truncated if the number of characters is more than 255.
    If lo IsNot Nothing AndAlso Not String.Equals(connectionString, originalConnectionString) Then
      connectionString = originalConnectionString
      Try
        lo.QueryTable.Connection = Galtario.ExcelCore.ExcelFunctions.StringToArray(connectionString)
      Catch e As COMException
        ' Not OK, should be ignored
      End Try
    End If
  Finally
    ' This runs in Finally, so passwords are protected whenever the table was created, even if the
    ' refresh failed.
    If lo IsNot Nothing Then
      If encryptPasswords Then
        Dim protectedConnectionString As String = SaveToDB.PasswordProtection.ProtectConnectionString(connectionString)
        If Not String.Equals(protectedConnectionString, connectionString, StringComparison.Ordinal) Then
          Try
            lo.QueryTable.Connection = Galtario.ExcelCore.ExcelFunctions.StringToArray(protectedConnectionString)
          Catch e As COMException
            ' NOK, just ignore
          End Try
        End If
      End If
    End If

    app.EnableEvents = oldEnableEvents
  End Try

  Dim displayPageBreaks As Boolean = True

  If app.Version > "12.0" Then
    displayPageBreaks = app.PrintCommunication
    ' The next line stops in Excel 2013!
    app.PrintCommunication = False
  End If

  Try
    Dim dataTableRange As Range
    ' Clearing the next operation should work, according to MS KB924757, but it breaks more often than it helps.
    If lo.InsertRowRange IsNot Nothing Then
      dataTableRange = app.Union(lo.Range.CurrentRegion, lo.InsertRowRange)
    Else
      dataTableRange = lo.Range.CurrentRegion
    End If

    If dataTableRange IsNot Nothing AndAlso dataTableRange.Cells.Count > 1 Then
      ' A single cell would give a one-cell print area, so it is skipped.
      ws.PageSetup.PrintArea = dataTableRange.Address()
    End If
  Finally
    If app.Version > "12.0" Then
      app.PrintCommunication = displayPageBreaks
    End If
  End Try
End Sub

Friend Shared Sub CreateQueryPivotTable(ByVal ws As Worksheet, ByVal address As String, ByVal connectionString As String, ByVal commandText As String)
  Dim range As Range = ws.Range(address).Cells(1, 1)
  Dim pt As PivotTable = range.GetPivotTable()
  Dim pc As PivotCache = Nothing

  If pt IsNot Nothing Then
    ' There is already a pivot table, so get the source of this pivot table
    ' and use this source for creating a pivot cache if it is only used once.
    Dim ptCacheIndex As Integer = pt.CacheIndex

    ' Count usage of ptCacheIndex
    Dim pcUsage As Integer = 0

    ' Counting stops at 2 because only "used exactly once" matters. A shared cache is never
    ' modified in place, since that would change the other pivot tables too.
    For Each wsTemp As Worksheet In TryCast(ws.Parent, Workbook).Sheets
      For Each ptTemp As PivotTable In wsTemp.PivotTables()
        If ptTemp.CacheIndex = ptCacheIndex Then
          pcUsage += 1
          If pcUsage > 1 Then
            Exit For
          End If
        End If
      Next

      If pcUsage > 1 Then
        Exit For
      End If
    Next

    If pcUsage = 1 Then
      pc = pt.PivotCache()
    End If
  End If

  If pc IsNot Nothing Then
    With pc
      ' The pivotcache seems to need the ODBC; string
      If connectionString.StartsWith("ODBC;", StringComparison.OrdinalIgnoreCase) Then
        .Connection = Galtario.ExcelCore.ExcelFunctions.StringToArray(Replace(connectionString, "ODBC;", "OLEDB;", 1, 1, CompareMethod.Text))
      Else
        .Connection = Galtario.ExcelCore.ExcelFunctions.StringToArray(connectionString)
      End If

      .CommandType = Galtario.ExcelCore.ExcelFunctions.CommandTextToCommandType(commandText)
      .CommandText = Galtario.ExcelCore.ExcelFunctions.StringToArray(commandText)

      ' Restore the ODBC;
      If connectionString.StartsWith("ODBC;", StringComparison.OrdinalIgnoreCase) Then
        ' CommandText is set while the connection may read OLEDB; ODBC strings are assigned again
        ' before the refresh.
        .Connection = Galtario.ExcelCore.ExcelFunctions.StringToArray(connectionString)
      End If

      ' Refresh the pivotcache
      .Refresh()
    End With
    Return
  End If

  Dim book As Workbook = ws.Parent
  Dim pivotTableName As String = FindPivotTableName(range)

  pc = book.PivotCaches().Create(SourceType:=XlPivotTableSourceType.xlExternal)

  With pc
    ' The pivotcache seems to need the ODBC; string
    .Connection = Galtario.ExcelCore.ExcelFunctions.StringToArray(connectionString)

    .CommandType = Galtario.ExcelCore.ExcelFunctions.CommandTextToCommandType(commandText)
    .CommandText = commandText

    If pt Is Nothing Then
      ' Create new pivot table in the existing worksheet at address
      .CreatePivotTable(TableDestination:=range, TableName:=pivotTableName, ReadData:=False)

    Else
      ' Create a new pivot table and copy the format from the original one.
      Dim app As Application = ws.Application
      ' To avoid Excel asking about overwriting data, because the CreatePivotTable does not accept none range
      Dim alertState As Boolean = app.DisplayAlerts
      Dim targetSheet As Worksheet = Nothing

      ' To avoid worksheet change events firing
      Dim enableEvents As Boolean = app.EnableEvents
      If enableEvents Then
        app.EnableEvents = False
      End If

      Try
        ' Create new pivot table at a temporary worksheet
        targetSheet = DirectCast(book.Sheets.Add(Type:=XlSheetType.xlWorksheet), Worksheet)
        .CreatePivotTable(targetSheet.Cells(1, 1), pivotTableName, False)
        ' This rebinds the existing pivot table to the new cache before the temporary sheet is
        ' removed.
        pt.CacheIndex = .Index
      Finally
        If alertState Then
          ' Alerts are switched off just before the delete so removing the temporary sheet raises
          ' no confirmation prompt.
          app.DisplayAlerts = False
        End If

        ' Restore the situation
        If targetSheet IsNot Nothing Then
          targetSheet.Delete()
        End If

        If alertState Then
          app.DisplayAlerts = alertState
        End If

        If enableEvents Then
          app.EnableEvents = enableEvents
        End If
      End Try
    End If
  End With
End Sub

Friend Shared Sub CreateNonQueryPivotTable(ByVal ws As Worksheet, ByVal address As String, ByVal arr As Object(,))
  Dim range As Range = ws.Range(address).Cells(1, 1)
  Dim pt As PivotTable = range.GetPivotTable()
  If pt IsNot Nothing Then
    Dim pc As PivotCache = pt.PivotCache()
    pc.Recordset = GetRecordSet(arr)
    pc.Refresh()
    Return
  End If

  Dim book As Workbook = ws.Parent
  Dim pivotTableName As String = FindPivotTableName(range)
  Dim pivotCache As PivotCache = book.PivotCaches().Create(SourceType:=XlPivotTableSourceType.xlExternal)
  pivotCache.Recordset = GetRecordSet(arr)
  pivotCache.CreatePivotTable(TableDestination:=range, TableName:=pivotTableName, ReadData:=False)
End Sub

Friend Shared Function GetRecordSet(ByVal arr As Object(,)) As Object
  Dim rs As Object = CreateObject("ADODB.Recordset")
  ' arr is indexed as (column, row). Row 0 holds the column names.
  Dim nor As Integer = arr.GetLength(1) - 1
  Dim noc As Integer = arr.GetLength(0) - 1
  Dim colOffset As Integer = 0

  ' The leading "_RowNum" column is skipped only when the array has at least three columns.
  If noc > 1 AndAlso String.Equals(CStr(arr(0, 0)), "_RowNum", StringComparison.OrdinalIgnoreCase) Then
    colOffset = 1
  End If

  Dim flds As Object = CallByName(rs, "Fields", CallType.Get)
  For col As Integer = colOffset To noc
    Dim ColName As Object = arr(col, 0)
    If ColName Is Nothing Then
      ColName = String.Format(CultureInfo.InvariantCulture, "Column{0}", col)
      arr(col, 0) = ColName
    End If

    ' A column whose values are all Nothing or DateTime is appended as adDate; any other value
    ' makes it adVariant.
    Dim isString As Boolean = True
    For row As Integer = 1 To nor
      If arr(col, row) IsNot Nothing AndAlso Not TypeOf arr(col, row) Is DateTime Then
        isString = False
        Exit For
      End If
    Next

    If isString Then
      CallByName(flds, "Append", CallType.Method, ColName, adDate, 25)
    Else
      CallByName(flds, "Append", CallType.Method, ColName, adVariant, 25)
    End If
  Next

  CallByName(rs, "Open", CallType.Method)
  For row As Integer = 1 To nor
    CallByName(rs, "AddNew", CallType.Method)
    For col As Integer = colOffset To noc
      ' Field positions are shifted by colOffset so they match the appended fields.
      CallByName(rs, "Fields", CallType.Let, col - colOffset, GetCellValue(arr(col, row)))
    Next
  Next

  Return rs
End Function

Friend Shared Sub CreateNonQueryDataTable(ByVal ws As Worksheet, ByVal address As String, ByVal arr As Object(,),
                                          ByVal columns As IList(Of String), ByVal formulaColumns As ISet(Of String), ByRef formatLoaded As Boolean,
                                          ByVal isSameObject As Boolean,
                                          ByVal name As String, ByVal rowNumbers As Boolean)
  Dim app As Application = ws.Application
  Dim range As Range = ws.Range(address).Cells(1, 1)
  Dim lo As ListObject = range.ListObject

  Dim transposedArray As Object(,) = Transpose(arr, columns, formulaColumns, formatLoaded, isSameObject, rowNumbers)
  ' With 0, an existing table keeps its header and only data rows are written below it; with 1,
  ' the header row is written too.
  Dim headerDelta As Integer = If((isSameObject AndAlso formatLoaded), 0, 1)

  Dim dataTableName As String = FindDataTableName(range)
  Dim writeCols As Integer = transposedArray.GetLength(1)
  Dim writeRows As Integer = transposedArray.GetLength(0)

  ' Save EnableEvents property value to restore it at the end of process
  Dim enableEvents As Boolean = app.EnableEvents

  If lo IsNot Nothing Then
    ' Delete the data table if not isSameObject or the format should be loaded

    address = lo.Range.Cells(1, 1).Address()
    dataTableName = lo.DisplayName

    Try
      ' Filtered-out rows would otherwise be skipped when the table is resized or deleted.
      lo.AutoFilter?.ShowAllData()
    Catch e As COMException
      ' No need to show all data when it cannot
    End Try

    ' The row count includes the header. With headerDelta 1 the transposed array already holds the
    ' header row; with 0 one row is added for it.
    ResizeListObject(app, lo, writeRows + 1 - headerDelta)
    If Not isSameObject OrElse Not formatLoaded Then
      app.EnableEvents = False
      Try
        lo.Delete()
      Finally
        app.EnableEvents = enableEvents
      End Try

      lo = Nothing
    Else
      ' With nothing to write, the existing table is left as it is.
      If writeRows = 0 Then Return

      ' Add data to existing list object, so use the absolute QueryTable.
      If lo.SourceType = XlListObjectSourceType.xlSrcQuery Then
        lo.Unlink()
      End If
    End If

    range = ws.Range(address)
  End If

  app.EnableEvents = False
  Try
    ' If the table starts at row 5 and writeRows is 4, headerDelta 1 writes rows 5 to 8 (header
    ' included) and headerDelta 0 writes rows 6 to 9.
    Dim dataRange As Range = app.Range(ws.Cells(range.Row + 1 - headerDelta, range.Column), ws.Cells(range.Row + writeRows - headerDelta, range.Column + writeCols - 1))
    dataRange.Value = transposedArray
    If lo Is Nothing Then

      lo = ws.ListObjects.Add(XlListObjectSourceType.xlSrcRange, dataRange, XlListObjectHasHeaders:=XlYesNoGuess.xlYes)
      Try
        lo.DisplayName = If(String.IsNullOrEmpty(name), dataTableName, name)
      Catch e As COMException
        ' Ignore
      End Try

      Dim col As Integer = -1

      ' Header names are compared by position, assuming Excel created the list columns in the same
      ' order as the transposed array.
      For Each tableColumn As ListColumn In lo.ListColumns
        col += 1
        If tableColumn.Name <> CStr(transposedArray(0, col)) AndAlso Not CStr(transposedArray(0, col)).StartsWith("'", StringComparison.Ordinal) Then
          ' Now add ' in name so Excel will accept the name.
          tableColumn.Name = "'" & CStr(transposedArray(0, col))
        End If
      Next
    End If
  Finally
    app.EnableEvents = enableEvents
  End Try
End Sub

Friend Shared Sub ResizeListObject(ByVal app As Application, ByVal lo As ListObject, ByVal rowCount As Integer)
  ' Is the number of rows the same as current number of rows (minus a total row) then
  ' the listobjectset needs no updating
  Dim locr As Integer = lo.Range.Rows.Count
  Dim lorc As Integer = locr - (If(lo.ShowTotals, 1, 0))

  If lorc = rowCount Then Return

  ' Create the range
  Dim cell As Range = lo.Range.Cells(1, 1)
  Dim newCellCount As Integer = lo.ListColumns.Count
  Dim rowRange As Range

  ' Is it an overwrite?
  If rowCount = 1 AndAlso lo.DataBodyRange Is Nothing Then Return

  If lorc > rowCount Then
    With DirectCast(lo.Parent, Worksheet)
      ' Deletes lorc - rowCount rows directly below the header. For example, lorc 10 and rowCount
      ' 4 delete 6 rows, so the total row stays attached.
      rowRange = lo.Application.Range(.Cells(cell.Row + 1, cell.Column), .Cells(cell.Row + 1 + lorc - rowCount - 1, cell.Column + newCellCount - 1))
    End With

    Dim oldEnableEvents As Boolean = app.EnableEvents
    If oldEnableEvents Then app.EnableEvents = False

    Try
      rowRange.Delete(XlDeleteShiftDirection.xlShiftUp)
    Finally
      If oldEnableEvents Then app.EnableEvents = oldEnableEvents
    End Try
  ElseIf lorc < rowCount Then
    With DirectCast(lo.Parent, Worksheet)
      ' Inserts rowCount - lorc rows just past the current table range, formatted from the row
      ' above. For example, a header at row 1 with locr 5 and rowCount 8 inserts rows 6 to 8.
      rowRange = lo.Application.Range(.Cells(cell.Row + locr, cell.Column), .Cells(cell.Row + locr + rowCount - lorc - 1, cell.Column + newCellCount - 1))
    End With

    Dim oldEnableEvents As Boolean = app.EnableEvents

    If oldEnableEvents Then app.EnableEvents = False

    Try
      rowRange.Insert(XlInsertShiftDirection.xlShiftDown, XlInsertFormatOrigin.xlFormatFromLeftOrAbove)
    Finally
      If oldEnableEvents Then app.EnableEvents = oldEnableEvents
    End Try
  End If
End Sub

Friend Shared Function Transpose(ByVal arr As Object(,), ByVal columns As IList(Of String), ByVal formulaColumns As ISet(Of String), ByRef formatLoaded As Boolean, ByVal isSameObject As Boolean,
                                  ByVal rowNumbers As Boolean) As Object(,)
  ' origRows and origColumns correct, because the array is not yet transposed!
  Dim origColumns As Integer = arr.GetLength(1) - 1
  Dim origRows As Integer = arr.GetLength(0) - 1

  ' Build lookup table for transposition of the columns
  Dim columnSortIndex As Integer
  Dim columnIndexLookup As New Dictionary(Of String, Integer)
  Dim ColSortIndexLookup As New SortedList(Of Integer, String)
  Dim maxFullColumnCount As Integer

  ' 1. Fill columns sortorder list for known columns (probably empty)
  If columns IsNot Nothing Then
    For columnIndex As Integer = 0 To columns.Count - 1
      ' Known columns get indices 0, 1000, 2000, … so columns not in the list can slot in after
      ' the known column that precedes them. For example, with known columns A and B and incoming
      ' fields A, X, B, X gets index 1 and sorts between A and B.
      columnSortIndex = columnIndex * 1000 ' Reserve 1000 columns for new fields, to be added after the basic known one.

      columnIndexLookup(columns(columnIndex)) = columnSortIndex

      ColSortIndexLookup(columnSortIndex) = columns(columnIndex)
    Next
  End If

  ' 2. Add columns with a name and existing data (expand maxFullColumnCount)
  '    column 0 contains the header array!
  Dim dataColumns As New HashSet(Of String)
  maxFullColumnCount = 0
  For origRow As Integer = 0 To origRows
    Dim columnName As String

    ' Add columnname if not existing to reserve columnspace
    columnName = CStr(GetCellValue(arr(origRow, 0)))

    ' Unnamed fields get "Column<index>", written back into arr so the transposition below finds
    ' them by the same name.
    If String.IsNullOrEmpty(columnName) Then
      columnName = String.Format(CultureInfo.InvariantCulture, "Column{0}", origRow)
      arr(origRow, 0) = columnName
    Else
      arr(origRow, 0) = columnName
    End If

    dataColumns.Add(columnName)

    ' Already known column?
    If Not columnIndexLookup.TryGetValue(columnName, columnSortIndex) Then
      ' No, then determine the new column index, higher than the previousColumnIndex
      columnSortIndex = maxFullColumnCount + 1
      columnIndexLookup(columnName) = columnSortIndex
      ColSortIndexLookup(columnSortIndex) = columnName
    End If

    ' A new column's index is one above the index of the field processed just before it, which
    ' keeps it next to that field in the sorted order.
    maxFullColumnCount = columnSortIndex
  Next

  ' Build list of columns to update
  Dim orderedColumns As IList(Of String) = ColSortIndexLookup.Values
  Dim writeColumns As New List(Of String)
  For columnIndex As Integer = 0 To orderedColumns.Count - 1
    ' Columns are written when they have incoming data, with "_RowNum" dropped unless rowNumbers
    ' is set. Formula columns are always written, even without data.
    If (dataColumns.Contains(orderedColumns(columnIndex)) AndAlso (rowNumbers OrElse Not String.Equals(orderedColumns(columnIndex), "_RowNum", StringComparison.Ordinal))) OrElse (formulaColumns IsNot Nothing AndAlso formulaColumns.Contains(orderedColumns(columnIndex))) Then
      writeColumns.Add(orderedColumns(columnIndex))
    End If
  Next

  ' Any formats previously saved. 
  ' Also in the past, blank names were derived from the _Table number; this solution led to trouble when
  ' trying to save data in a row. When adding a column in a table with a blank name for different data, the
  ' Application.Union approach only loaded parts of a format.
  formatLoaded = False
  ' Format counts as loaded only when the written columns match the known columns one for one, in
  ' the same order and ignoring case.
  If (columns IsNot Nothing AndAlso columns.Count = writeColumns.Count) Then
    formatLoaded = True
    ' Same length, so run tests.
    For i As Integer = 0 To columns.Count - 1
      If Not String.Equals(columns(i), writeColumns(i), StringComparison.OrdinalIgnoreCase) Then
        formatLoaded = False
        Exit For
      End If
    Next
  End If

  ' Create column names line
  Dim resultHeaderOffset As Integer = If(isSameObject AndAlso formatLoaded, 0, 1)


  ' Create the result array
  Dim result As Object(,) = New Object(origColumns - 1 + resultHeaderOffset, writeColumns.Count - 1) {}

  ' Create column reference dictionary
  Dim refColumnToIndex As New Dictionary(Of String, Integer)
  For i As Integer = 0 To writeColumns.Count - 1
    If resultHeaderOffset = 1 Then 'Same as- Not sameObject OrElse Not formatLoaded
      result(0, i) = writeColumns(i)
    End If
    refColumnToIndex(writeColumns(i)) = i
  Next

  ' Transpose 
  For origRow As Integer = 0 To origRows
    If refColumnToIndex.TryGetValue(CStr(arr(origRow, 0)), columnSortIndex) Then
      For origColumn As Integer = 1 To origColumns
        Dim origCell As Object = GetCellValue(arr(origRow, origColumn))

        ' Nothing values are not written, so those cells stay empty.
        If origCell IsNot Nothing Then
          result(origColumn - 1 + resultHeaderOffset, columnSortIndex) = origCell
        End If
      Next
    End If
  Next

  Return result
End Function

Friend Shared Function GetCellValue(ByVal value As Object) As Object
  If value Is Nothing Then Return value

  If TypeOf value Is DateTime Then
    ' Dates before 1900-01-01 are passed as an OLE Automation number, since Excel's 1900 date
    ' system cannot hold them as dates.
    If DateTime.Compare(CDate(value), MinDateTime) < 0 Then
      Return CDate(value).ToOADate()
    End If
    Return value
  End If

  If Not TypeOf value Is String Then
    Return value
  End If

  ' Empty strings become Nothing, so the cell is left empty.
  If String.IsNullOrEmpty(CStr(value)) Then
    Return Nothing
  End If

  Dim stringValue As String = CStr(value)

  ' 32767 characters is the Excel cell text limit.
  If stringValue.Length >= 32767 Then
    ' Create a string less than 32768 to avoid addition of a ' during readback of a textfile
    stringValue = stringValue.Substring(0, 32767)
  End If

  ' A leading ' makes Excel store the value as literal text instead of a formula.
  If stringValue.StartsWith("=", StringComparison.Ordinal) OrElse stringValue.StartsWith("'", StringComparison.Ordinal) Then
    Return "'" & stringValue
  End If

  If "0123456789".IndexOf(stringValue(0)) >= 0 Then
    ' We have an number or a date
    Dim d As Double
    Dim dt As DateTime

    ' Text that parses as an invariant number or date is kept as text. For example, "007" is
    ' written as "'007" so the leading zeros survive.
    If Double.TryParse(stringValue, NumberStyles.Number, CultureInfo.InvariantCulture, d) OrElse DateTime.TryParse(stringValue, CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then
      Return "'" & stringValue
    End If
  End If

  ' This catches date-like text whose first character is not a digit.
  If stringValue.Length >= 6 AndAlso "0123456789".IndexOf(stringValue(stringValue.Length - 1)) >= 0 Then
    ' We have a number or a date
    ' Skip above because see numbers with other numberscheme
    Dim d As DateTime
    If DateTime.TryParse(stringValue, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then
      Return "'" & stringValue
    End If
  End If

  Return value
End Function

Friend Shared Function CommentFormulas(ByVal lo As ListObject) As Range
  ' Determine the cells with a formula that depend on the list object.

  ' First determine the direct formulae (top formulae)
  Dim app As Application = lo.Application
  Dim dataRange As Range = lo.Range
  Dim commentedCells As Range = Nothing

  Dim allRanges As Range = Nothing

  Dim oldEnableEvents As Boolean = app.EnableEvents

  If oldEnableEvents Then
    app.EnableEvents = False
  End If
  Try
    ' Any failure to get dependents returns Nothing, so callers must accept Nothing.
    allRanges = dataRange.DirectDependents
  Catch e As Reflection.TargetInvocationException
    Return Nothing
  Catch e As COMException
    Return Nothing
  Finally
    If oldEnableEvents Then app.EnableEvents = oldEnableEvents
  End Try


  If allRanges Is Nothing OrElse allRanges.Count = 0 Then
    Return Nothing
  End If

  ' Collect the dependent areas that are not completely inside the list object
  Dim introRange As Range = Nothing

  For Each allArea As Range In allRanges.Areas
    Dim newInnerRange As Range = app.Intersect(allArea, dataRange)

    ' Areas lying wholly inside the table are skipped; partly outside areas are filtered cell by
    ' cell below.
    If newInnerRange Is Nothing OrElse newInnerRange.Address() <> allArea.Address() Then
      If introRange Is Nothing Then
        introRange = allArea
      Else
        introRange = app.Union(introRange, allArea)
      End If
    End If
  Next

  If introRange Is Nothing Then
    Return Nothing
  End If

  ' Add ' before all formulas outside the list object and thus make them strings.
  For Each cell As Range In introRange
    If app.Intersect(cell, dataRange) Is Nothing Then

      If commentedCells Is Nothing Then
        commentedCells = cell
      Else
        ' Add the cell to the selection set used for removing the '
        commentedCells = app.Union(commentedCells, cell)
      End If
      ' The returned range lists exactly these cells so UncommentFormulas can restore them.
      cell.Value = "'" & CStr(cell.Formula)
    End If
  Next

  Return commentedCells
End Function

Friend Shared Sub UncommentFormulas(ByVal commentedRange As Range)
  ' Remove extra ' from top to bottom one by one.
  ' Why? because Excel removes the value of the formula in the first cell if it removes ' from the first cell.
  If commentedRange Is Nothing Then Return

  For Each cell As Range In commentedRange
    Try
      ' Value reads back the formula text without the apostrophe, so assigning it to Formula
      ' restores the formula.
      cell.Formula = cell.Value
    Catch e As COMException
      ' Ignore
    End Try
  Next
End Sub
End Class
End Namespace
