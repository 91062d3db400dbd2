' Stores named lists in column A of a worksheet as blocks of rows, each opened by a "Start <name>"
' marker row and closed by an "End <name>" marker row, with the list's own rows in between.
' Callers create the sheet with InsertSheet, write lists through SaveArray or SaveDbRange, which
' build a marker-wrapped array and hand it to ReplaceData, and read them back with LoadRange or
' LoadArray. Lookups go through ExcelFunctions.ApplicationMatch on column A, so every method
' locates a list by exact marker text. Writes switch Excel events off and restore them only if
' they were on.
Imports System.Globalization
Imports System.Reflection
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Excel
Imports Galtario.ExcelCore

Namespace Galtario.ExcelStorage
	''' <summary>
	''' Shared-only helpers; the private constructor keeps the class from being instantiated.
	''' </summary>
	Friend NotInheritable Class WorkbookAsDB
		Private Sub New()
		End Sub

		''' <summary>
		''' True only when both marker cells are found by an exact match (match type 0) in column A;
		''' a result below 1 means no match. The order of the two markers is not checked.
		''' </summary>
		Friend Shared Function HasData(ByVal wb As Workbook, ByVal dataSheetName As String, ByVal listName As String) As Boolean
			Dim app As Application = wb.Application
			Dim c As Range = CType(CType(wb.Worksheets(dataSheetName), Worksheet).Columns(1), Range)
			Dim result As Boolean
			If ExcelFunctions.ApplicationMatch(app, ("Start " & listName), c, 0) < 1 Then
				result = False
			ElseIf ExcelFunctions.ApplicationMatch(app, ("End " & listName), c, 0) < 1 Then
				result = False
			Else
				result = True
			End If
			Return result
		End Function

		''' <summary>
		''' Events and alerts are switched off while replacing and restored in Finally, and only
		''' when they were on before.
		''' </summary>
		Friend Shared Sub ChangeListName(ByVal wb As Workbook, ByVal dataSheetName As String, ByVal oldListName As String, ByVal newListName As String)
			Dim app As Application = wb.Application
			Dim c As Range = CType(CType(wb.Worksheets(dataSheetName), Worksheet).Columns(1), Range)
			Dim isWatchExprsActive As Boolean = app.EnableEvents
			If isWatchExprsActive Then
				app.EnableEvents = False
			End If
			Dim isMonitorAlertMsgActive As Boolean = app.DisplayAlerts
			If isMonitorAlertMsgActive Then
				app.DisplayAlerts = False
			End If
			Try
				' xlPart with MatchCase False rewrites every cell in column A that contains
				' oldListName anywhere, so both markers change together, but so does any other
				' list name or column-A value containing the same text.
				c.Replace(oldListName, newListName, XlLookAt.xlPart, XlSearchOrder.xlByRows, False, Missing.Value, False, False)
			Finally
				If isMonitorAlertMsgActive Then
					app.DisplayAlerts = isMonitorAlertMsgActive
				End If
				If isWatchExprsActive Then
					app.EnableEvents = isWatchExprsActive
				End If
			End Try
		End Sub

		''' <summary>
		''' Collects the names of all lists whose Start marker contains "Start " &amp;
		''' listNameStart, using partial matching.
		''' </summary>
		Friend Shared Function GetListNameList(ByVal wb As Workbook, ByVal dataSheetName As String, ByVal listNameStart As String) As List(Of String)
			Dim list As New List(Of String)
			Dim Col As Range = CType(CType(wb.Sheets(dataSheetName), Worksheet).Columns(1), Range)
			Dim cel As Range = Col.Find(("Start " & listNameStart), Missing.Value, XlFindLookIn.xlValues, XlLookAt.xlPart, XlSearchOrder.xlByRows, XlSearchDirection.xlNext, False, Missing.Value, False)
			If cel IsNot Nothing Then
				' FindNext wraps around to the first hit, so the first address is kept to tell
				' when the search has gone full circle.
				Dim firstAddress As String = cel.Address(Missing.Value, Missing.Value, XlReferenceStyle.xlA1, Missing.Value, Missing.Value)
				Do
					' Substring(6) drops the six characters of "Start ", so "Start Orders" gives
					' "Orders".
					list.Add(cel.Value(Missing.Value).ToString.Substring(6))
					cel = Col.FindNext(cel)
				Loop While cel IsNot Nothing And cel.Address(Missing.Value, Missing.Value, XlReferenceStyle.xlA1, Missing.Value, Missing.Value) <> firstAddress
			End If
			Col = Nothing
			Return list
		End Function

		''' <summary>
		''' Find begins after A1, so A1 is searched last. Only the first match is examined: if it is
		''' an End marker or another value, Nothing is returned and no further cells are tried.
		''' </summary>
		Friend Shared Function FindFirstListName(ByVal wb As Workbook, ByVal dataSheetName As String, ByVal listNameFragment As String) As String
			Dim Col As Range = CType(CType(wb.Sheets(dataSheetName), Worksheet).Columns(1), Range)
			Dim cel As Range = Col.Find(listNameFragment, Col.Cells(1), XlFindLookIn.xlValues, XlLookAt.xlPart, XlSearchOrder.xlByRows, XlSearchDirection.xlNext, False, Missing.Value, False)
			Dim result As String
			If cel Is Nothing Then
				result = Nothing
			ElseIf Left(CStr(cel.Value(Missing.Value)), 6) <> "Start " Then
				result = Nothing
			Else
				' Mid is 1-based, so position 7 skips "Start " just like Substring(6).
				result = Mid(CStr(cel.Value(Missing.Value)), 7)
			End If
			Return result
		End Function

		''' <summary>
		''' Wipes every list on the sheet and rewrites the "ID" header that InsertSheet puts in A1.
		''' </summary>
		Friend Shared Sub ClearAllData(ByVal wb As Workbook, ByVal dataSheetName As String)
			Dim app As Application = wb.Application
			Dim dataWS As Worksheet = CType(wb.Sheets(dataSheetName), Worksheet)
			Dim isWatchExprsActive As Boolean = app.EnableEvents
			If isWatchExprsActive Then
				app.EnableEvents = False
			End If
			Try
				dataWS.UsedRange.ClearContents()
				CType(dataWS.Cells(1, 1), Range).Value(Missing.Value) = "ID"
			Finally
				If isWatchExprsActive Then
					app.EnableEvents = isWatchExprsActive
				End If
			End Try
		End Sub

		''' <summary>
		''' Deletes the whole rows from the Start marker through the End marker inclusive. Nothing
		''' is done when FindOldData reports either bound missing.
		''' </summary>
		Friend Shared Sub ClearData(ByVal wb As Workbook, ByVal dataSheetName As String, ByVal listName As String)
			Dim dataWS As Worksheet = CType(wb.Sheets(dataSheetName), Worksheet)
			Dim startRow As Integer
			Dim endRow As Integer
			FindOldData(dataWS, listName, startRow, endRow)
			If (startRow < 1) OrElse (endRow < 1) Then
				Exit Sub
			End If

			' From here on, a failing statement is skipped, so events are still switched back on
			' after a failed delete.
			On Error Resume Next
			Dim app As Application = wb.Application
			Dim isWatchExprsActive As Boolean = app.EnableEvents
			If isWatchExprsActive Then
				app.EnableEvents = False
			End If

			' Builds a row reference such as "5:9", which selects rows 5 to 9 inclusive.
			Dim listRows As Range = CType(dataWS.Rows.Item(String.Format(CultureInfo.InvariantCulture, "{0}:{1}", startRow, endRow)), Range)
			listRows.Delete(XlDirection.xlUp)

			If isWatchExprsActive Then
				app.EnableEvents = isWatchExprsActive
			End If
		End Sub

		''' <summary>
		''' Returns the marker rows through ByRef. When only one marker exists, its cell is renamed
		''' with a suffix so it no longer matches exactly, and the found row is set to 0 so callers
		''' treat the list as absent. For example, a lone "End Orders" becomes "End Orders without
		''' the start!!!", and endRow becomes 0.
		''' </summary>
		Friend Shared Sub FindOldData(ByVal ws As Worksheet, ByVal listName As String, ByRef startRow As Integer, ByRef endRow As Integer)
			On Error Resume Next
			Dim app As Application = ws.Application
			Dim c As Range = CType(ws.Columns(1), Range)
			startRow = ExcelFunctions.ApplicationMatch(app, ("Start " & listName), c, 0)
			endRow = ExcelFunctions.ApplicationMatch(app, ("End " & listName), c, 0)
			' Neither marker found: nothing to repair.
			If (startRow < 1) And (endRow < 1) Then Exit Sub
			If (startRow >= 1) AndAlso (endRow > 1) Then Exit Sub

			Dim isWatchExprsActive As Boolean = app.EnableEvents
			If isWatchExprsActive Then
				app.EnableEvents = False
			End If
			If startRow < 1 Then
				CType(ws.Cells(endRow, 1), Range).Value(Missing.Value) = CType(ws.Cells(endRow, 1), Range).Value(Missing.Value).ToString() & " without the start!!!"
				endRow = 0
			ElseIf endRow < 1 Then
				CType(ws.Cells(startRow, 1), Range).Value(Missing.Value) = CType(ws.Cells(startRow, 1), Range).Value(Missing.Value).ToString() & " without the end!!!"
				startRow = 0
			End If
			If isWatchExprsActive Then
				app.EnableEvents = isWatchExprsActive
			End If
		End Sub

		''' <summary>
		''' arr must already contain the Start and End marker rows. An absent list is appended below
		''' the used range. An existing block is first grown or shrunk to arr's row count, then
		''' cleared and overwritten. stringColumns holds 1-based column numbers within the written
		''' range.
		''' </summary>
		Friend Shared Sub ReplaceData(ByVal ws As Worksheet, ByVal listName As String, ByVal arr As Array, ByVal stringColumns As List(Of Integer))
			Dim startRow As Integer
			Dim endRow As Integer
			FindOldData(ws, listName, startRow, endRow)

			Dim app As Application = ws.Application
			Dim isWatchExprsActive As Boolean = app.EnableEvents
			If isWatchExprsActive Then
				app.EnableEvents = False
			End If

			Try
				If (startRow < 1) OrElse (endRow < 1) Then
					Dim used As Range = ws.UsedRange
					' UsedRange may not begin at row 1, so its first row plus its row count gives
					' the first empty row. For example, a used range of A3:D20 gives 3 + 18 = 21.
					Dim newStartRow As Integer = used.Row + used.Rows.Count
					Dim newRange As Range = app.Range(ws.Cells(newStartRow, 1), ws.Cells(newStartRow + arr.GetLength(0) - 1, arr.GetLength(1)))
					If stringColumns IsNot Nothing Then
						For I As Integer = 0 To stringColumns.Count - 1
							' Text format "@" is set before the values are written, so strings
							' such as "001" stay text and are not converted to numbers.
							CType(newRange.Columns.Item(stringColumns(I)), Range).NumberFormat = "@"
						Next
					End If
					newRange.Value = arr
					used = Nothing
					' Exit Sub inside Try still runs Finally, so events are restored.
					Exit Sub
				End If

				Dim DataNum As Integer = arr.GetLength(0)
				Dim OldNum As Integer = endRow - startRow + 1
				If OldNum < DataNum Then
					' Example: an old block in rows 10..14 gives OldNum 5. With 8 new rows, rows
					' "10:12" are inserted, shifting the old block down, and the block becomes
					' rows 10..17.
					Dim listRows As Range = CType(ws.Rows.Item(String.Format(CultureInfo.InvariantCulture, "{0}:{1}", startRow, startRow + DataNum - OldNum - 1)), Range)
					listRows.Insert(XlInsertShiftDirection.xlShiftDown, XlInsertFormatOrigin.xlFormatFromLeftOrAbove)
				ElseIf OldNum > DataNum Then
					' Example: the same 5-row block with 3 new rows deletes rows "10:11", leaving
					' rows 10..12 for the new block.
					Dim listRows As Range = CType(ws.Rows.Item(String.Format(CultureInfo.InvariantCulture, "{0}:{1}", startRow, startRow + OldNum - DataNum - 1)), Range)
					listRows.Delete(XlDirection.xlUp)
				End If

				Dim listRange As Range = app.Range(ws.Cells(startRow, 1), ws.Cells(startRow + arr.GetLength(0) - 1, arr.GetLength(1)))
				' EntireRow.Clear removes values and formats across the full rows, including cells
				' to the right of arr's width, before the new text formats are applied.
				listRange.EntireRow.Clear()

				If stringColumns IsNot Nothing Then
					For I As Integer = 0 To stringColumns.Count - 1
						CType(listRange.Columns.Item(stringColumns(I)), Range).NumberFormat = "@"
					Next
				End If

				listRange.Value = arr
			Finally
				If isWatchExprsActive Then
					app.EnableEvents = isWatchExprsActive
				End If
			End Try
		End Sub

		Friend Shared Function LoadArray(ByVal wb As Workbook, ByVal dataSheetName As String, ByVal listName As String) As Object(,)
			' A columnCount of 0 lets LoadRange work out the width.
			Return LoadArray(wb, dataSheetName, listName, 0)
		End Function

		Friend Shared Function LoadArray(ByVal wb As Workbook, ByVal dataSheetName As String, ByVal listName As String, ByVal columnCount As Integer) As Object(,)
			Dim arr As Range = LoadRange(wb, dataSheetName, listName, columnCount)
			If arr Is Nothing Then
				Return Nothing
			End If
			' Range.Value returns a 1-based 2-D array for several cells, but a single value for
			' one cell.
			Dim result As Object(,) = TryCast(arr.Value(Missing.Value), Object(,))
			If TypeOf result Is Object(,) Then
				Return result
			End If
			' A single cell is wrapped into a 2x2 array with the value at (1,1), so callers can
			' keep 1-based indexing; index 0 is left empty.
			result = New Object(1, 1) {}
			result(1, 1) = arr.Value(Missing.Value)
			Return result
		End Function

		Friend Shared Function LoadRange(ByVal wb As Workbook, ByVal dataSheetName As String, ByVal listName As String) As Range
			Return LoadRange(wb, dataSheetName, listName, 0)
		End Function

		''' <summary>
		''' Returns the rows strictly between the markers, or Nothing when there is no Start marker
		''' or when the End marker is not at least two rows below it, which means the list is empty.
		''' </summary>
		Friend Shared Function LoadRange(ByVal wb As Workbook, ByVal dataSheetName As String, ByVal listName As String, ByVal columnCount As Integer) As Range
			' Any failing statement here is skipped rather than raised to the caller.
			On Error Resume Next
			Dim app As Application = wb.Application
			Dim ws As Worksheet = CType(wb.Sheets(dataSheetName), Worksheet)
			Dim c As Range = CType(ws.Columns(1), Range)
			Dim startRow As Integer = ExcelFunctions.ApplicationMatch(app, ("Start " & listName), c, 0)
			If startRow < 1 Then
				Return Nothing
			End If
			Dim endRow As Integer = ExcelFunctions.ApplicationMatch(app, ("End " & listName), c, 0)
			If endRow <= startRow + 1 Then
				Return Nothing
			End If
			If columnCount = 0 Then
				' CountA counts the non-blank cells of the first data row, which is used as the
				' width. A first row of ID, Name, blank, Qty gives 3, so columns A..C are
				' returned; the header row is therefore expected to have no gaps.
				columnCount = CInt(app.WorksheetFunction.CountA(ws.Rows(startRow + 1)))
			End If
			Return app.Range(ws.Cells(startRow + 1, 1), ws.Cells(endRow - 1, columnCount))
		End Function

		''' <summary>
		''' The first row of dbRange holds field names, and column 1 is the ID, which is always
		''' kept. Columns whose names are in fields are copied, and columns whose first non-empty
		''' value is a string get text format. An optional row-number column can be added. The
		''' result is wrapped in markers and written through ReplaceData.
		''' </summary>
		Friend Shared Sub SaveDbRange(ByVal wb As Workbook, ByVal dataSheetName As String, ByVal listName As String, ByVal dbRange As Range,
									  ByVal fields As ISet(Of String))
			Dim app As Application = dbRange.Application
			Dim ws As Worksheet = CType(wb.Worksheets(dataSheetName), Worksheet)
			Dim arr(,) As Object
			Dim columns As New List(Of Integer)
			Dim stringColumns As New List(Of Integer)
			Dim cols As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
			columns.Add(1)  '送到Excel的数组总是跟ID字段对齐的
			If dbRange.Columns.Count = 1 Then   '如果是普通数组，直接导出就好
				If dbRange.Rows.Count = 1 Then
					'如果只有一个栏位一笔资料，要放入数组
					arr = New Object(0, 0) {}
					Try
						arr(0, 0) = dbRange.Value(Missing.Value)
					Catch ex As System.Runtime.InteropServices.COMException
						arr(0, 0) = dbRange.Value2
					End Try
					' The single-cell array is 0-based, so the ID column index becomes 0, and the
					' lower-bound check further down copies arr(0,0) directly.
					columns.Item(0) = 0
				Else
					'一般array，直接使用array即可
					Try
						arr = CType(dbRange.Value(Missing.Value), Object(,))
					Catch ex As System.Runtime.InteropServices.COMException
						arr = CType(dbRange.Value2, Object(,))
					End Try
				End If
			Else
				Dim allFields(,) As Object = CType(CType(dbRange.Rows.Item(1), Range).Value(Missing.Value), Object(,))
				Dim firstRow As Integer = allFields.GetLowerBound(0)
				Dim firstColumn As Integer = allFields.GetLowerBound(1)
				' The loop starts at the second column because the ID column is already in the
				' list. firstColumn ends as the last selected column index and sets how wide a
				' range is read.
				For I As Integer = allFields.GetLowerBound(1) + 1 To allFields.GetUpperBound(1)
					If fields.Contains(CStr(allFields(firstRow, I))) Then
						cols.Add(CStr(allFields(firstRow, I)))
						columns.Add(I)
						firstColumn = I
						' columns includes the ID, so a count above fields.Count means every
						' requested field was found. For example, with fields {Name, Qty}, the
						' loop stops once columns holds [1, x, y].
						If columns.Count > fields.Count Then
							Exit For
						End If
					End If
				Next
				Dim firstCel As Range = CType(dbRange.Cells(1, 1), Range)
				' Offsetting by (rows - 1, firstColumn - 1) from the top-left cell spans through
				' the last selected column. For example, firstColumn 5 reads five columns.
				Dim finalCel As Range = firstCel.Offset(dbRange.Rows.Count - 1, firstColumn - 1)
				Dim rng As Range = app.Range(firstCel, finalCel)
				Try
					arr = CType(rng.Value(Missing.Value), Object(,))
				Catch ex As System.Runtime.InteropServices.COMException
					' Value2 returns raw values with no Date or Currency conversion.
					arr = CType(rng.Value2, Object(,))
				End Try
				'判读第一笔资料中到底那些栏位是字符串（不包含ID栏位）。
				'这里只会读取不超过50笔资料，不可能更多了
				Dim lastRow As Integer = If(arr.GetUpperBound(0) > 50, 50, arr.GetUpperBound(0))
				For I As Integer = 1 To columns.Count - 1
					Dim field As Integer = columns(I)
					For Row As Integer = firstRow + 1 To lastRow
						If arr(Row, field) Is Nothing Then
							Continue For
						End If
						If TypeOf arr(Row, field) Is String Then
							stringColumns.Add(I + 1)
							Exit For
						Else
							Exit For
						End If
					Next
				Next
			End If

			' The row count includes the header row.
			Dim rows As Integer = arr.GetLength(0)

			Dim cols2 As Integer = columns.Count

			Dim rowNumName As String = Nothing
			' The first of "rownum" or "rownum2" that is requested but not present as a real
			' column gets a generated column; at most one is added.
			For Each name As String In {"rownum", "rownum2"}
				If fields.Contains(name) AndAlso Not cols.Contains(name) Then
					rowNumName = name
					'列数为资料的栏位，另外加上行号栏位
					cols2 += 1
					Exit For
				End If
			Next

			' VB upper bounds make this rows + 2 rows: Start marker, header, data rows, End
			' marker. Example: 4 source rows with columns [1,3,5] gives a 6x3 array, or 6x4 with a
			' row number.
			Dim result(rows + 2 - 1, cols2 - 1) As Object
			result(0, 0) = "Start " & listName
			result(rows + 1, 0) = "End " & listName
			If arr.GetLowerBound(0) = 0 Then
				'是有开始为0的一般数组
				result(1, 0) = arr(0, 0)
			Else
				For C As Integer = 0 To columns.Count - 1
					Dim Field As Integer = columns(C)
					For I As Integer = 1 To rows
						result(I, C) = arr(I, Field)
					Next
				Next
				If Not String.IsNullOrEmpty(rowNumName) Then
					'处理行号
					Dim C As Integer = columns.Count
					result(1, C) = rowNumName
					For I As Integer = 2 To rows
						' Data rows are numbered from 1. With rows = 4, result rows 2, 3 and 4 get
						' 1, 2 and 3.
						result(I, C) = I - 1
					Next
				End If
			End If

			ReplaceData(ws, listName, result, stringColumns)
		End Sub

		Friend Shared Sub SaveArray(ByVal wb As Workbook, ByVal dataSheetName As String, ByVal listName As String, ByVal arr As Array)
			SaveArray(wb, dataSheetName, listName, arr, arr.GetLength(0))
		End Sub

		''' <summary>
		''' A count of 0 removes the whole list, markers included. Otherwise only the first count
		''' rows are saved. A 1-D array becomes a single column, and no columns are text-formatted.
		''' </summary>
		Friend Shared Sub SaveArray(ByVal wb As Workbook, ByVal dataSheetName As String, ByVal listName As String, ByVal arr As Array,
									ByVal count As Integer)
			If count = 0 Then
				ClearData(wb, dataSheetName, listName)
			Else
				Dim result As Array
				If arr.Rank = 1 Then
					result = GetOneDimentionalDataArray(arr, count, listName)
				Else
					result = GetDataArray(arr, count, listName)
				End If
				ReplaceData(CType(wb.Worksheets(dataSheetName), Worksheet), listName, result, Nothing)
			End If
		End Sub

		''' <summary>
		''' Writes the markers and data directly from a given row: data in rows row+1..row+count,
		''' End marker in row+count+1. A 1-D array is turned into a column by Transpose.
		''' </summary>
		Private Shared Sub WriteArray(ByVal ws As Worksheet, ByVal listName As String, ByVal arr As Array, ByVal count As Integer, ByVal row As Integer)
			Dim app As Application = ws.Application
			Dim sh As Worksheet = ws
			Dim isWatchExprsActive As Boolean = app.EnableEvents
			If isWatchExprsActive Then
				app.EnableEvents = False
			End If
			Try
				CType(sh.Cells(row, 1), Range).Value = ("Start " & listName)
				If count > 0 Then
					Dim result As Range = CType(sh.Cells(row + 1, 1), Range)
					If arr.Rank = 1 Then
						app.Range(result, sh.Cells(row + count, 1)).Value = app.WorksheetFunction.Transpose(arr)
					Else
						app.Range(result, sh.Cells(row + count, arr.GetLength(1))).Value = arr
					End If
				End If
			Finally
				' Being in Finally, the End marker is written even when the data write fails, so
				' the block stays closed.
				CType(sh.Cells(row + count + 1, 1), Range).Value = "End " & listName
				If isWatchExprsActive Then
					app.EnableEvents = isWatchExprsActive
				End If
			End Try
			sh = Nothing
		End Sub

		''' <summary>
		''' Array.Copy treats both arrays as flat row-major sequences, so copying rowCount*cols
		''' elements to flat offset cols (the start of row 1) places the first rowCount source rows
		''' between the markers. For example, a 3x2 source gives a 5x2 result.
		''' </summary>
		Private Shared Function GetDataArray(ByVal arr As Array, ByVal rowCount As Integer, ByVal listName As String) As Object(,)
			Dim cols As Integer = arr.GetLength(1)
			Dim result(rowCount + 1, cols - 1) As Object
			result(0, 0) = "Start " & listName
			result(rowCount + 1, 0) = "End " & listName
			Array.Copy(arr, 0, result, cols, rowCount * cols)
			Return result
		End Function

		''' <summary>
		''' The source's first dimension is taken as the fields and its second as the records.
		''' Result cell (I, Col) reads GetValue(firstColumn + Col, firstRow + I). For a 0-based 2x3
		''' source, row 1 gets arr(0,0) and arr(1,0).
		''' </summary>
		Private Shared Function GetTransposedDataArray(ByVal arr As Array, ByVal rowCount As Integer, ByVal listName As String) As Object(,)
			Dim cols As Integer = arr.GetLength(0)
			Dim firstRow As Integer = arr.GetLowerBound(0) - 1
			Dim firstColumn As Integer = arr.GetLowerBound(1)
			Dim result(rowCount + 1, cols - 1) As Object
			result(0, 0) = "Start " & listName
			result(rowCount + 1, 0) = "End " & listName
			For I As Integer = 1 To rowCount
				For Col As Integer = 0 To cols - 1
					result(I, Col) = arr.GetValue(firstColumn + Col, firstRow + I)
				Next
			Next
			Return result
		End Function

		Private Shared Function GetOneDimentionalDataArray(ByVal arr As Array, ByVal rowCount As Integer, ByVal listName As String) As Object(,)
			Dim firstRow As Integer = arr.GetLowerBound(0) - 1
			Dim result(rowCount + 1, 0) As Object
			result(0, 0) = "Start " & listName
			result(rowCount + 1, 0) = "End " & listName
			For I As Integer = 1 To rowCount
				result(I, 0) = arr.GetValue(firstRow + I)
			Next
			Return result
		End Function

		Friend Shared Sub InsertSheet(ByVal wb As Workbook, ByVal dataSheetName As String)
			InsertSheet(wb, dataSheetName, True)
		End Sub

		Friend Shared Sub InsertEmptySheet(ByVal wb As Workbook, ByVal dataSheetName As String)
			InsertSheet(wb, dataSheetName, False)
		End Sub

		''' <summary>
		''' Does nothing if the sheet exists. Sheets.Add after the last sheet activates the new
		''' sheet, so ActiveWindow freezes its top row beneath the bold "ID" header.
		''' </summary>
		Private Shared Sub InsertSheet(ByVal wb As Workbook, ByVal dataSheetName As String, ByVal insertID As Boolean)
			If Not ExcelFunctions.SheetExists(wb, dataSheetName) Then
				Dim app As Application = wb.Application
				Dim active As Object = app.ActiveSheet
				Dim isScreenUpdateActive As Boolean = app.ScreenUpdating
				If isScreenUpdateActive Then
					app.ScreenUpdatingLogged("WorkbookAsDB.InsertSheet", False)
				End If
				Dim dataSheet As Worksheet = CType(wb.Sheets.Add(Missing.Value, wb.Sheets.Item(wb.Sheets.Count), Missing.Value, XlSheetType.xlWorksheet),
												   Worksheet)
				dataSheet.Name = dataSheetName
				If insertID Then
					Dim isWatchExprsActive As Boolean = app.EnableEvents
					If isWatchExprsActive Then
						app.EnableEvents = False
					End If
					Try
						dataSheet.Range("A1").Value(Missing.Value) = "ID"
						dataSheet.Range("A1").Font.Bold = True
						app.ActiveWindow.SplitRow = 1
						app.ActiveWindow.FreezePanes = True
					Finally
						If isWatchExprsActive Then
							app.EnableEvents = isWatchExprsActive
						End If
					End Try
				End If
				' The previous sheet is reactivated before the new sheet becomes very hidden,
				' which keeps it out of Excel's Unhide dialog.
				ExcelFunctions.SheetActivate(active)
				dataSheet.Visible = XlSheetVisibility.xlSheetVeryHidden
				If isScreenUpdateActive Then
					app.ScreenUpdatingLogged("WorkbookAsDB.InsertSheet", isScreenUpdateActive)
				End If
			End If
		End Sub

		Friend Shared Sub DeleteSheet(ByVal wb As Workbook, ByVal dataSheetName As String)
			' Any failing statement is skipped, so alerts and screen updating are still restored
			' afterwards.
			On Error Resume Next
			If Not ExcelFunctions.SheetExists(wb, dataSheetName) Then
				Exit Sub
			End If

			Dim app As Application = wb.Application
			Dim monitorAlertMsg As Boolean = app.DisplayAlerts
			' Turning alerts off suppresses Excel's delete confirmation.
			app.DisplayAlerts = False

			Dim isScreenUpdateActive As Boolean = app.ScreenUpdating
			If isScreenUpdateActive Then
				app.ScreenUpdatingLogged("WorkbookAsDB.DeleteSheet", False)
			End If

			Dim sheet As Worksheet = CType(wb.Worksheets(dataSheetName), Worksheet)
			If sheet IsNot Nothing Then
				' The sheet is made visible before deletion, since InsertSheet leaves it very
				' hidden.
				sheet.Visible = XlSheetVisibility.xlSheetVisible
				sheet.Delete()
			End If

			' Screen updating is reset to its original value unconditionally, unlike the guarded
			' restore in InsertSheet.
			app.ScreenUpdatingLogged("WorkbookAsDB.DeleteSheet", isScreenUpdateActive)
			app.DisplayAlerts = monitorAlertMsg
		End Sub
	End Class
End Namespace
