' Saves and restores an Excel ListObject's per-column formatting, data validation, formula
' columns, sort fields and totals row through the shared Store. Save methods pass a name and a
' property to Store.AddSaveValue, and load methods read the same data back with Store.GetProperty
' under keys of the form "name_property". Plain column properties are not applied in place:
' LoadColumnRangeProperties collects them into a cache keyed by property and value.
' RestoreFormulaColumns first re-creates missing formula columns in their saved order and then
' writes their formulas. Table changes are made with Application.EnableEvents switched off, and
' the earlier setting is put back afterwards.
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel

Namespace Galtario.ExcelFormats

	Partial Friend NotInheritable Class ExcelTableFormat

		''' <summary>
		''' setPropertyCache must already hold a dictionary for every name in
		''' Properties.ColumnProperties, or the lookup below throws KeyNotFoundException. Font,
		''' interior and border settings are applied to this column through helper calls, but plain
		''' properties are only queued in that cache.
		''' </summary>
		Private Shared Sub LoadColumnRangeProperties(ByVal app As Excel.Application, ByVal columnData As Range,
						ByVal columnName As String, ByVal setPropertyCache As IDictionary(Of String, IDictionary(Of Object, Range)))
			Const WrapTextName As String = "WrapText"
			Dim hasFontProperties As Boolean

			For Each propertyName In Properties.ColumnProperties
				Dim value As Object = Store.GetProperty(columnName & "_" & propertyName)

				' A missing WrapText entry counts as False, so a column that currently wraps text
				' is queued to be reset rather than left alone.
				If propertyName = WrapTextName AndAlso value Is Nothing Then
					value = False
				End If

				If value IsNot Nothing Then
					Dim formatValue = CallByName(columnData, propertyName, CallType.Get)

					' Only values that differ from the column's current value are queued. For
					' example, a saved False against a current True puts this column under
					' rangeDict(False).
					If Not Equals(value, formatValue) Then
						Dim rangeDict = setPropertyCache(propertyName)
						Dim cellsRange As Range = Nothing

						' The first column needing a value is stored as it is, and later ones are
						' merged with Application.Union. Two columns that both need False
						' therefore end up as one multi-area range under that key.
						If Not rangeDict.TryGetValue(value, cellsRange) Then
							rangeDict(value) = columnData
						Else
							rangeDict(value) = app.Union(cellsRange, columnData)
						End If
					End If
				End If
			Next

			' Only the presence of a saved font key is checked here, and one hit is enough to load
			' all font properties.
			For Each propertyName In Properties.FontProperties
				If Store.GetProperty(columnName & "_Font." & propertyName) IsNot Nothing Then
					hasFontProperties = True
					Exit For
				End If
			Next

			' A saved Font.Color on its own also triggers the font load.
			If hasFontProperties OrElse Store.GetProperty(columnName & "_Font.Color") IsNot Nothing Then
				LoadFontProperties(DirectCast(CallByName(columnData, "Font", CallType.Get), Excel.Font),
								   columnName, "_Font.")
			End If

			' Interior settings load if any one of these four keys was saved.
			If Store.GetProperty(columnName & "_Interior.ColorIndex") IsNot Nothing _
					OrElse Store.GetProperty(columnName & "_Interior.Color") IsNot Nothing _
					OrElse Store.GetProperty(columnName & "_Interior.Pattern") IsNot Nothing _
					OrElse Store.GetProperty(columnName & "_Interior.PatternColor") IsNot Nothing Then
				LoadInteriorProperties(DirectCast(CallByName(columnData, "Interior", CallType.Get), Interior),
									   columnName, "_Interior.")
			End If

			' Each border index gets its own key prefix, formatted with the invariant culture. An
			' index of 7 gives "_Border7.".
			For Each borderIndex In ColumnBorders
				Dim border = columnData.Borders(borderIndex)
				Dim prefix = String.Format(System.Globalization.CultureInfo.InvariantCulture,
										   "_Border{0}.", borderIndex)
				LoadBorderProperties(border, columnName, prefix)
			Next
		End Sub

		''' <summary>
		''' Validation is read from the column's first cell only. COMException and
		''' TargetInvocationException (from the late-bound CallByName reads) are swallowed, so
		''' values added before a failure stay in the Store and later ones are skipped.
		''' </summary>
		Private Shared Sub SaveColumnValidation(ByVal firstCell As Range, ByVal columnName As String,
												ByRef tempSheet As Excel.Worksheet)
			Try
				Dim dataValidation = DirectCast(CallByName(firstCell, "Validation", CallType.Get), Validation)

				If dataValidation Is Nothing Then
					Return
				End If

				Dim validationType = CType(CallByName(dataValidation, "Type", CallType.Get), XlDVType)

				' Input-only validation has no rule to keep, so nothing is saved for it.
				If validationType = XlDVType.xlValidateInputOnly Then
					Return
				End If

				Dim validationOperator = CType(dataValidation.Operator, XlFormatConditionOperator)

				Store.AddSaveValue(columnName, "Validation.Type", validationType)
				Store.AddSaveValue(columnName, "Validation.Operator", validationOperator)

				' Formula2 is saved only for the Between and NotBetween operators, which are the
				' only ones that use a second bound.
				For Each formulaName In New String() {"Formula1", "Formula2"}
					If formulaName = "Formula2" AndAlso
							validationOperator <> XlFormatConditionOperator.xlBetween AndAlso
							validationOperator <> XlFormatConditionOperator.xlNotBetween Then
						Continue For
					End If

					Dim value As Object = CallByName(dataValidation, formulaName, CallType.Get)

					' Types other than decimal and date, such as lists, keep the formula value
					' exactly as Excel returned it.
					If validationType <> XlDVType.xlValidateDecimal AndAlso validationType <> XlDVType.xlValidateDate Then
					ElseIf validationType = XlDVType.xlValidateDate Then
						value = PrepareSaveFormula(firstCell, value, tempSheet)

						Dim dblValue As Double

						' When the prepared date formula is a plain number, it is read as an OLE
						' Automation date serial and stored as invariant "M/d/yyyy" text.
						If TypeOf value Is String AndAlso
								Double.TryParse(CStr(value), NumberStyles.Number, CultureInfo.InvariantCulture, dblValue) Then
							value = Date.FromOADate(dblValue).ToString("M/d/yyyy", CultureInfo.InvariantCulture)
						End If
					Else
						value = PrepareSaveFormula(firstCell, value, tempSheet)
					End If

					Store.AddSaveValue(columnName, "Validation." & formulaName, value)
				Next

				Store.SaveObjectProperty(dataValidation, columnName, "Validation.", "AlertStyle")
				Store.SaveObjectProperties(dataValidation, columnName, "Validation.", ValidationProperties)
			Catch ex As COMException
				' ignore
			Catch ex As Reflection.TargetInvocationException
				' ignore
			End Try
		End Sub

		''' <summary>
		''' Nothing is applied unless both the saved type and operator exist. COM errors from
		''' Validation.Add or from the property loads are swallowed.
		''' </summary>
		Private Shared Sub LoadColumnValidation(ByVal columnData As Range, ByVal columnName As String)
			Try
				Dim value As Object = Store.GetProperty(columnName & "_Validation.Type")

				If value Is Nothing Then
					Return
				End If

				Dim validationType = CType(value, XlDVType)

				value = Store.GetProperty(columnName & "_Validation.Operator")

				If value Is Nothing Then
					Return
				End If

				Dim formula1 As Object = Store.GetProperty(columnName & "_Validation.Formula1")
				Dim formula2 As Object = Store.GetProperty(columnName & "_Validation.Formula2")

				If validationType = XlDVType.xlValidateList Then
					' Both commas and semicolons become the current culture's list separator. With
					' ";" as separator, "A,B;C" becomes "A;B;C".
					formula1 = Replace(Replace(CStr(formula1), ",", CultureInfo.CurrentCulture.TextInfo.ListSeparator),
									   ";", CultureInfo.CurrentCulture.TextInfo.ListSeparator)
				ElseIf validationType = XlDVType.xlValidateDate Then
					Dim result As Date = Nothing
					Dim minDate As New Date(1900, 1, 1)

					' A bound is parsed with the invariant culture first, then with the current
					' one. Parsed dates earlier than the code's minimum are raised to it and
					' rewritten as current-culture short dates, while text that parses in neither
					' culture (for example a formula) passes through unchanged.
					If Date.TryParse(CStr(formula1), CultureInfo.InvariantCulture, DateTimeStyles.None, result) OrElse
							Date.TryParse(CStr(formula1), CultureInfo.CurrentCulture, DateTimeStyles.None, result) Then
						If Date.Compare(result, minDate) < 0 Then
							result = minDate
						End If

						formula1 = result.ToShortDateString()
					End If

					' Formula2 may be absent for single-bound operators, so it is parsed only when
					' present.
					If formula2 IsNot Nothing AndAlso
							(Date.TryParse(CStr(formula2), CultureInfo.InvariantCulture, DateTimeStyles.None, result) OrElse
							 Date.TryParse(CStr(formula2), CultureInfo.CurrentCulture, DateTimeStyles.None, result)) Then

						If Date.Compare(result, minDate) < 0 Then
							result = minDate
						End If

						formula2 = result.ToShortDateString()
					End If
				End If

				' Here value holds the saved operator. Missing.Value leaves Validation.Add's
				' optional Formula2 argument out for operators that take a single bound.
				Select Case CInt(value)
					Case XlFormatConditionOperator.xlBetween, XlFormatConditionOperator.xlNotBetween
						columnData.Validation.Add(validationType, Store.GetProperty(columnName & "_Validation.AlertStyle"),
												  value, formula1, formula2)
					Case Else
						columnData.Validation.Add(validationType, Store.GetProperty(columnName & "_Validation.AlertStyle"),
												  value, formula1, Reflection.Missing.Value)
				End Select

				' The remaining saved validation settings are applied after Add has created the
				' rule.
				Store.LoadObjectProperties(columnData.Validation, columnName, "_Validation.", ValidationProperties)
			Catch ex As COMException
			End Try
		End Sub

		''' <summary>
		''' The header array is 1-based, and row 1 columns 1..upper bound are copied, so result(i)
		''' is the header of table column i+1.
		''' </summary>
		Private Shared Function GetColumnHeaders(ByVal lo As ListObject) As IList(Of String)
			Dim result As New List(Of String)
			Dim data = ListObjectExtensions.HeaderArray(lo)

			For i As Integer = 1 To data.GetUpperBound(1)
				result.Add(CStr(data(1, i)))
			Next i

			' For a query table that shows row numbers, the first header is forced to "_RowNum",
			' whatever text the sheet shows.
			If Not String.Equals(result(0), "_RowNum", StringComparison.Ordinal) AndAlso
					lo.SourceType = XlListObjectSourceType.xlSrcQuery AndAlso lo.QueryTable.RowNumbers Then
				result(0) = "_RowNum"
			End If

			Return result
		End Function

		''' <summary>
		''' The first pass selects saved R1C1 formulas and re-creates any column that the table
		''' lacks. The second pass writes each formula into the first data row of its column.
		''' </summary>
		Private Shared Sub RestoreFormulaColumns(ByVal lo As ListObject, ByVal loadedColumns As IList(Of String))
			Dim app = lo.Application
			Dim enableEventsValue As Boolean = app.EnableEvents
			Dim headers = GetColumnHeaders(lo)
			Dim formulaColumnsCache As New Dictionary(Of String, String)
			' read and prepare the formula data
			For columnPos As Integer = 0 To loadedColumns.Count - 1
				Dim columnName = loadedColumns(columnPos)
				Dim formula As Object = Store.GetProperty(columnName & "_FormulaR1C1")

				If formula Is Nothing Then
					Continue For
				End If

				' Saved values that do not start with "=" are constants, not formulas, and are
				' skipped.
				If Not CStr(formula).StartsWith("=", StringComparison.Ordinal) Then
					Continue For
				End If

				' skip DDE link formulas
				If CStr(formula).IndexOf("|"c) > 0 AndAlso CStr(formula).IndexOf("!"c) > 0 AndAlso
						CStr(formula).IndexOf("|"c) < CStr(formula).IndexOf("!"c) Then
					' Text where "|" comes before "!", as in "=App|Topic!Item", is treated as a
					' DDE link and not restored.
					Continue For
				End If

				If headers.Contains(columnName) Then
					formulaColumnsCache(columnName) = CStr(formula)
				Else
					' The missing column goes right after the nearest earlier loaded column that
					' still exists. With loadedColumns A,B,C and headers A,C, B finds A at index
					' 0, so it is added at table position 2 and inserted at headers index 1,
					' giving A,B,C.
					Dim previousColumnIndex As Integer = -1
					' restore the column with the same order as before
					For prevColumnPos As Integer = columnPos - 1 To 0 Step -1
						previousColumnIndex = headers.IndexOf(loadedColumns(prevColumnPos))
						If previousColumnIndex >= 0 Then Exit For
					Next prevColumnPos

					Dim formulaColumn As ListColumn

					If enableEventsValue Then
						app.EnableEvents = False
					End If

					Try
						' If no earlier column is found, or it is the last one, the new column is
						' appended at the end.
						If previousColumnIndex = -1 Or previousColumnIndex + 2 > headers.Count Then
							formulaColumn = lo.ListColumns.Add()
							headers.Add(columnName)
						Else
							formulaColumn = lo.ListColumns.Add(previousColumnIndex + 2)
							headers.Insert(previousColumnIndex + 1, columnName)
						End If
					Finally
						If enableEventsValue Then
							app.EnableEvents = enableEventsValue
						End If
					End Try

					Try
						' Renaming can fail (for example on a clash), so the cache below uses the
						' name the column actually got, which the second pass reads back from the
						' sheet.
						formulaColumn.Name = columnName
					Catch ex As COMException
						' ignore
					End Try

					formulaColumnsCache(formulaColumn.Name) = CStr(formula)
				End If
			Next columnPos

			If formulaColumnsCache.Count = 0 Then
				Return
			End If

			' When the table has been renamed since saving, every occurrence of the old name in
			' the formula text is replaced, so table references point to the current table.
			Dim oldListObjectName = Store.GetStringProperty("_ListObjectName")
			Dim newListObjectName = lo.Name
			Dim headersArr = ListObjectExtensions.HeaderArray(lo)

			If enableEventsValue Then
				app.EnableEvents = False
			End If

			Try
				' Headers are read again because the first pass may have added columns. The loop
				' starts at column 2, so the first column never receives a formula.
				For columnIndex As Integer = 2 To headersArr.GetUpperBound(1)
					Dim columnName = CStr(headersArr.GetValue(1, columnIndex))
					Dim formulaValue As String = Nothing

					' restore the formulas
					If formulaColumnsCache.TryGetValue(columnName, formulaValue) Then

						' upd the formulas if necessary
						If Not String.IsNullOrEmpty(oldListObjectName) AndAlso
								oldListObjectName <> newListObjectName Then
							formulaValue = formulaValue.Replace(oldListObjectName, newListObjectName)
						End If

						Dim errMsg As String = Nothing

						Try
							' Cells(2, n) of lo.Range is the first data row, since row 1 is the
							' header. A formula that is already there is not overwritten.
							If String.IsNullOrEmpty(CStr(CType(lo.Range.Cells(2, columnIndex), Range).FormulaR1C1)) Then
								CType(lo.Range.Cells(2, columnIndex), Range).FormulaR1C1 = formulaValue
							End If
						Catch comEx As COMException
							errMsg = comEx.Message
						End Try

						' Each failing column gets its own message, and the loop goes on with the
						' next column.
						If Not String.IsNullOrEmpty(errMsg) Then
							MsgBox(Core.LocalizationManager.GetString("It is an error during formula restoring." &
																		"{0}{0}Column: {1}{0}Formula: {2}{0}Source Message: {3}",
																	  vbCrLf, columnName, formulaValue, errMsg),
								   MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly,
								   "SaveToDB Formula Restoring")
						End If
					End If
				Next columnIndex
			Finally
				If enableEventsValue Then
					app.EnableEvents = enableEventsValue
				End If
			End Try
		End Sub

		''' <summary>
		''' Sort fields are numbered from 1 in their current order. The key column's header is found
		''' by its offset from the table's first column: a table starting in column 3 with its key
		''' in column 5 uses headers(2).
		''' </summary>
		Private Shared Sub SaveSortProperties(ByVal lo As ListObject, ByVal headers As IList(Of String))
			Dim topColumn = lo.Range.Column
			Dim sortFieldCounter As Integer = 0

			For Each sortField As SortField In lo.Sort.SortFields
				sortFieldCounter += 1

				With sortField
					Store.AddSaveValue("SortFields(" & sortFieldCounter & ")", "KeyfieldName",
								 headers(.Key.Column - topColumn))
					Store.AddSaveValue("SortFields(" & sortFieldCounter & ")", "SortOn", .SortOn)
					Store.AddSaveValue("SortFields(" & sortFieldCounter & ")", "Order", .Order)
					Store.AddSaveValue("SortFields(" & sortFieldCounter & ")", "DataOption", .DataOption)
				End With
			Next
		End Sub

		Private Shared Sub LoadSortProperties(ByVal lo As ListObject, ByVal headers As IList(Of String), ByVal sheetSelected As Boolean)
			' On Error Resume Next lets any failing step (a missing column, ShowAllData with no
			' filter, Apply) fall through to the next statement.
			On Error Resume Next
			With lo.Sort
				.SortFields.Clear()
				Dim sortFieldCounter As Integer = 1
				Dim sortFieldPrefix = "SortFields(" & CStr(sortFieldCounter) & ")"
				Dim keyFieldName = Store.GetStringProperty(sortFieldPrefix & "_KeyfieldName")

				' Fields are read as SortFields(1), SortFields(2) and so on until the first
				' missing key name, so a gap ends the list. A name that is no longer a header is
				' skipped, but counting goes on.
				Do While Not String.IsNullOrEmpty(keyFieldName)
					Dim keyRange As Range = Nothing
					Dim columnIndex = headers.IndexOf(keyFieldName) + 1

					If columnIndex > 0 Then
						keyRange = lo.ListColumns(columnIndex).DataBodyRange
					End If

					If keyRange IsNot Nothing Then
						.SortFields.Add(keyRange, Store.GetProperty(sortFieldPrefix & "_SortOn"),
										Store.GetProperty(sortFieldPrefix & "_Order"), Reflection.Missing.Value,
										Reflection.Missing.Value)
					End If

					sortFieldCounter += 1
					sortFieldPrefix = "SortFields(" & CStr(sortFieldCounter) & ")"
					keyFieldName = Store.GetStringProperty(sortFieldPrefix & "_KeyfieldName")
				Loop

				' A counter above 1 means at least one key name was read, even if no field could
				' be added.
				If sortFieldCounter > 1 Then
					Dim activeSheet As Object = Nothing
					Dim app As Excel.Application = Nothing
					Dim eventEnabled As Boolean = True

					' If the table's sheet is not active, it is activated with events off, and the
					' previously active sheet is reactivated after sorting.
					If Not sheetSelected Then
						app = lo.Application
						eventEnabled = app.EnableEvents
						activeSheet = app.ActiveSheet
						Dim activeSheetName As String = CStr(CallByName(activeSheet, "Name", CallType.Get))
						Dim wSheet = CType(lo.Parent, Excel.Worksheet)

						If wSheet.Name = activeSheetName Then
							sheetSelected = True
						Else
							If eventEnabled Then
								app.EnableEvents = False
							End If

							CType(lo.Parent, Excel._Worksheet).Activate()

							If eventEnabled Then
								app.EnableEvents = eventEnabled
							End If
						End If
					End If

					' All filters are cleared before the sort is applied.
					lo.AutoFilter.ShowAllData()

					.Header = XlYesNoGuess.xlYes
					.MatchCase = False
					.Orientation = XlSortOrientation.xlSortColumns
					.SortMethod = XlSortMethod.xlPinYin
					.Apply()

					If Not sheetSelected Then
						If eventEnabled Then
							app.EnableEvents = False
						End If

						CallByName(activeSheet, "Activate", CallType.Method)

						If eventEnabled Then
							app.EnableEvents = eventEnabled
						End If
					End If
				End If
			End With
		End Sub

		''' <summary>
		''' ShowTotals is saved under an empty name, which is read back as "_ShowTotals". A column's
		''' calculation is stored only when it is not None.
		''' </summary>
		Private Shared Sub SaveListTotals(ByVal lo As ListObject, ByVal headers As IList(Of String))
			With lo
				Store.AddSaveValue("", "ShowTotals", .ShowTotals)

				If .ShowTotals Then
					For columnCount As Integer = 0 To headers.Count - 1
						Dim calculation = .ListColumns(columnCount + 1).TotalsCalculation

						If calculation <> XlTotalsCalculation.xlTotalsCalculationNone Then
							Store.AddSaveValue(headers(columnCount), "TotalsCalculation", calculation)
						End If
					Next columnCount
				End If
			End With
		End Sub

		Private Shared Sub LoadListTotals(ByVal lo As ListObject, ByVal headers As IList(Of String))
			Dim savedValue = Store.GetProperty("_ShowTotals")

			If savedValue IsNot Nothing Then
				' Saved calculations are applied by header position, so headers(i) maps to
				' ListColumns(i + 1).
				If CBool(savedValue) Then
					With lo
						.ShowTotals = True

						For columnCount As Integer = 0 To headers.Count - 1
							savedValue = Store.GetProperty(headers(columnCount) & "_TotalsCalculation")

							' Zero or missing values are skipped, so a column whose saved setting
							' is None keeps its current calculation.
							If savedValue IsNot Nothing AndAlso CInt(savedValue) > 0 Then
								.ListColumns(columnCount + 1).TotalsCalculation = CType(CInt(savedValue), XlTotalsCalculation)
							End If
						Next columnCount
					End With
				ElseIf lo.ShowTotals Then
					lo.ShowTotals = False
				End If
			End If
		End Sub

		''' <summary>
		''' Builds a comma-joined list of distinct cell values in cell order. Doubles and Booleans
		''' are formatted with the invariant culture and empty cells become "". Cells holding 1.5,
		''' "x", 1.5 give "1.5,x".
		''' </summary>
		Private Shared Function GetFilteredValues(ByVal r As Range) As String
			Dim sb As New Text.StringBuilder
			Dim uValues As New HashSet(Of String)

			For Each curCell As Range In r
				Dim v As Object = curCell.Value()

				Select Case If(v Is Nothing, String.Empty, v.GetType().ToString)
					Case "System.Double"
						v = CDbl(v).ToString(CultureInfo.InvariantCulture)
					Case "System.String"
					Case "System.Datetime"
						v = CDate(v).ToString("MM\/dd\/yyyy", CultureInfo.InvariantCulture)
					Case "System.Boolean"
						v = CBool(v).ToString(CultureInfo.InvariantCulture)
					Case Else
				End Select

				Dim cellValueText = CStr(v)

				If uValues.Contains(cellValueText) = False Then
					uValues.Add(cellValueText)

					If sb.Length > 0 Then
						sb.Append(",")
					End If

					sb.Append(cellValueText)
				End If
			Next curCell

			Return sb.ToString()
		End Function

		''' <summary>
		''' Splits the comma list and returns pairs of the number 2 followed by the part with its
		''' apostrophes removed. For "'a','b'" this gives {2, "a", 2, "b"}, an array of twice as
		''' many elements as there are parts.
		''' </summary>
		Friend Shared Function GetFilteredDateArray(ByVal filter As String) As Object
			Dim filterParts() As String = Split(filter, ",")

			If filterParts.Length < 1 Then
				Return Nothing
			End If

			Dim dateArray(((UBound(filterParts, 1) * 2) + 1)) As Object

			For i As Integer = 0 To UBound(filterParts, 1)
				dateArray(i * 2) = 2
				dateArray((i * 2) + 1) = filterParts(i).Replace("'", "")
			Next i

			Return dateArray
		End Function

	End Class

End Namespace
