' Saves an Excel table's AutoFilter criteria, table style flags and window layout into the shared
' Store, and restores them to a ListObject from it. The Save methods write values with
' AddSaveValue under a header key (empty for table-wide settings), and the Load methods read them
' back with GetProperty under the header, an underscore and the same property name, so both sides
' must spell each name identically. Columns are matched by position: header i maps to table column
' i + 1. GetInvariantFilter and GetExcelFilter convert decimal separators in comparison criteria
' between the current culture and "." so that saved criteria are culture-neutral.
#Region " Imports "

Imports Microsoft.Office.Interop.Excel
Imports System.Runtime.InteropServices
Imports Galtario.Core
Imports System.Globalization
Imports System.Collections.Generic

#End Region

Namespace Galtario.ExcelFormats
	Partial Friend NotInheritable Class ExcelTableFormat

#Region " Save/Load Structured Data "

        ''' <summary>
        ''' Builds a flat array in which each filter string becomes a pair: the constant 2, then the
        ''' string with every apostrophe removed. Two filters give a four-element array, for
        ''' example. Returns Nothing for a null or empty list.
        ''' </summary>
        Friend Shared Function GetFilteredDateArray(filters As IList(Of String)) As Object
            If filters Is Nothing OrElse filters.Count = 0 Then Return Nothing

            Dim filterArray As Object() = New Object(filters.Count * 2 - 1) {}

            For i As Integer = 0 To filters.Count - 1
                filterArray(i * 2) = 2
                filterArray(i * 2 + 1) = filters(i).Replace("'", "")
            Next

            Return filterArray
        End Function
        ''' <summary>
        ''' Normalizes a comparison criterion to use "." as the decimal separator before it is
        ''' saved. Only strings with no "*" wildcard and at least one of &lt;, &gt; or = are
        ''' changed, and only when the culture's separator is not ".". With "," as separator,
        ''' "&gt;3,5" becomes "&gt;3.5", while "*3,5" and non-string criteria are returned as they
        ''' are.
        ''' </summary>
        Private Shared Function GetInvariantFilter(filter As Object) As Object
            If TypeOf filter IsNot String Then Return filter

            If CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "." Then Return filter

            Dim text As String = CStr(filter)
            If text.IndexOf("*"c) < 0 AndAlso text.IndexOfAny(New Char() {"<"c, ">"c, "="c}) >= 0 Then
                Return text.Replace(CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator, ".")
            End If

            Return filter
        End Function
        ''' <summary>
        ''' Converts a saved criterion back for Excel on load. A string that contains &lt; or &gt;
        ''' keeps its "." separator. A string without "*" that contains only "=" gets "." replaced
        ''' by the culture separator, so with "," as separator "=3.5" becomes "=3,5". The method
        ''' returns early when the culture already uses ".".
        ''' </summary>
        Private Shared Function GetExcelFilter(filter As Object) As Object
            If TypeOf filter IsNot String Then Return filter

            If CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "." Then Return filter

            Dim text As String = CStr(filter)
            If text.IndexOf("*"c) < 0 AndAlso text.IndexOfAny(New Char() {"<"c, ">"c}) >= 0 Then
                Return filter
            ElseIf text.IndexOf("*"c) < 0 AndAlso text.IndexOfAny(New Char() {"="c}) >= 0 Then
                Return text.Replace(".", CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator)
            End If

            Return filter
        End Function

        ''' <summary>
        ''' Writes each filtered column's operator and criteria to the Store under its header.
        ''' Because of On Error Resume Next, any failing COM call is skipped and the loop goes on
        ''' with the next statement.
        ''' </summary>
        Private Shared Sub SaveAutoFilters(lo As ListObject, headers As IList(Of String))
            On Error Resume Next

            Dim rng As Range = lo.DataBodyRange
            If rng Is Nothing Then Return

            Dim xla As Application = lo.Application

            Dim af As AutoFilter = lo.AutoFilter

            Dim col As Range
            ' The headers must be in table column order, because header i is read as AutoFilter
            ' column i + 1.
            For i As Integer = 0 To headers.Count - 1
                Dim colNumber As Integer = i + 1
                Dim filter As Filter = af.Filters(colNumber)
                If filter.[On] Then
                    Dim headerKey As String = headers(i)
                    Select Case filter.[Operator]
                        Case XlAutoFilterOperator.xlFilterValues
                            col = CType(rng.Columns(colNumber), Range)

                            ' A value-list filter is saved as the column's visible cells, as
                            ' GetFilteredValues turns them, rather than as the filter's own
                            ' criteria.
                            Dim outputRange As Range = col.SpecialCells(XlCellType.xlCellTypeVisible)

                            ' When the first visible cell holds a date, the list goes under
                            ' Criteria2. LoadAutoFilters uses the same split, taking Criteria1 as
                            ' a comma list and Criteria2 as dates.
                            If IsDate(CType(outputRange.Cells(1, 1), Range).Value) Then
                                Store.AddSaveValue(headerKey, "AutoFilter.Operator", filter.[Operator])
                                Store.AddSaveValue(headerKey, "AutoFilter.Criteria2", GetFilteredValues(outputRange))
                            Else
                                Store.AddSaveValue(headerKey, "AutoFilter.Criteria1", GetFilteredValues(outputRange))
                                Store.AddSaveValue(headerKey, "AutoFilter.Operator", filter.[Operator])
                            End If
                        Case XlAutoFilterOperator.xlTop10Items, XlAutoFilterOperator.xlBottom10Items
                            col = CType(rng.Columns(colNumber), Range)

                            ' Top/bottom item filters are stored as the number of column cells
                            ' that match Criteria1 under COUNTIF. If Criteria1 is ">=50" and 7
                            ' rows match, "7" is saved.
                            Dim cnt As Integer = CInt(xla.WorksheetFunction.CountIf(col, GetInvariantFilter(filter.Criteria1)))

                            Store.AddSaveValue(headerKey, "AutoFilter.Operator", filter.[Operator])
                            Store.AddSaveValue(headerKey, "AutoFilter.Criteria1", CStr(cnt))
                        Case XlAutoFilterOperator.xlTop10Percent, XlAutoFilterOperator.xlBottom10Percent
                            col = CType(rng.Columns(colNumber), Range)
                            ' The percentage is the matching count over the column's row count,
                            ' rounded. For example, 7 matches in 20 rows give Math.Round(35) = 35.
                            Dim cnt As Integer = CInt(Math.Round(xla.WorksheetFunction.CountIf(col, GetInvariantFilter(filter.Criteria1)) / col.Rows.Count * 100))
                            Store.AddSaveValue(headerKey, "AutoFilter.Operator", filter.[Operator])
                            Store.AddSaveValue(headerKey, "AutoFilter.Criteria1", CStr(cnt))
                        Case XlAutoFilterOperator.xlFilterDynamic
                            Store.AddSaveValue(headerKey, "AutoFilter.Operator", filter.[Operator])
                            Store.AddSaveValue(headerKey, "AutoFilter.Criteria1", filter.Criteria1)
                        Case XlAutoFilterOperator.xlFilterCellColor
                            Store.AddSaveValue(headerKey, "AutoFilter.Operator", filter.[Operator])

                            Dim cellColor As Object = filter.Criteria1
                            ' A cell-color criterion is saved as color properties with the prefix
                            ' "AutoFilter.Criteria1." rather than as a single value.
                            SaveColorProperties(cellColor, headerKey, "AutoFilter.Criteria1.", Nothing)

                        Case XlAutoFilterOperator.xlFilterFontColor
                            Store.AddSaveValue(headerKey, "AutoFilter.Operator", filter.[Operator])
                            Store.AddSaveValue(headerKey, "AutoFilter.Criteria1", filter.Criteria1)

                        Case XlAutoFilterOperator.xlFilterIcon
                            Store.AddSaveValue(headerKey, "AutoFilter.Operator", filter.[Operator])

                            ' An icon criterion is stored as its icon set ID and its index within
                            ' that set, which LoadAutoFilters uses to find the icon again in the
                            ' workbook.
                            Dim icon As Icon = CType(filter.Criteria1, Icon)
                            Store.AddSaveValue(headerKey, "AutoFilter.Criteria1.IconSet.ID", icon.Parent.ID)
                            Store.AddSaveValue(headerKey, "AutoFilter.Criteria1.Index", icon.Index)

                        Case XlAutoFilterOperator.xlFilterNoFill
                            Store.AddSaveValue(headerKey, "AutoFilter.Operator", filter.[Operator])

                        Case XlAutoFilterOperator.xlFilterNoIcon
                            Store.AddSaveValue(headerKey, "AutoFilter.Operator", filter.[Operator])

                        ' An operator value of 0 saves only the criterion and no operator key. On
                        ' load, a missing operator sends the column down the single-criterion
                        ' path.
                        Case 0
                            Store.AddSaveValue(headerKey, "AutoFilter.Criteria1", GetInvariantFilter(filter.Criteria1))

                        ' Other operators, such as two-criteria combinations, save both criteria
                        ' in invariant form together with the operator.
                        Case Else
                            Store.AddSaveValue(headerKey, "AutoFilter.Criteria1", GetInvariantFilter(filter.Criteria1))
                            Store.AddSaveValue(headerKey, "AutoFilter.Operator", filter.[Operator])
                            Store.AddSaveValue(headerKey, "AutoFilter.Criteria2", GetInvariantFilter(filter.Criteria2))
                    End Select
                End If
                filter = Nothing
            Next
        End Sub
        ''' <summary>
        ''' Clears the table's current filters, then reapplies the saved filters column by column.
        ''' </summary>
        Private Shared Sub LoadAutoFilters(lo As ListObject, headers As IList(Of String))
            Dim af As AutoFilter = lo.AutoFilter
            Dim afExists As Boolean = False
            ' The first pass only checks whether any header has a saved operator or criterion, so
            ' a table with no saved filters is cleared and left unfiltered.
            For i As Integer = 0 To headers.Count - 1
                Dim headerKey As String = headers(i)

                If Store.GetProperty(headerKey + "_AutoFilter.Operator") IsNot Nothing Then
                    afExists = True
                    Exit For
                ElseIf Store.GetProperty(headerKey + "_AutoFilter.Criteria1") IsNot Nothing Then
                    afExists = True
                    Exit For
                ElseIf Store.GetProperty(headerKey + "_AutoFilter.Criteria2") IsNot Nothing Then
                    afExists = True
                    Exit For
                End If
            Next

            Try
                ' ShowAllData runs before the early return, so existing filters are removed even
                ' when nothing is restored. A COMException at this step is ignored.
                If af IsNot Nothing Then af.ShowAllData()
            Catch ex As COMException

            End Try

            If Not afExists Then Return

            Dim rng As Range = lo.Range
            Dim wkb As Workbook = CType(rng.Worksheet.Parent, Workbook)

            For i As Integer = 0 To headers.Count - 1
                Dim headerKey As String = headers(i)
                Dim colNumber As Integer = i + 1

                Try
                    Dim filter As Filter = af.Filters(colNumber)

                    Dim criteria1 As Object = Store.GetProperty(headerKey + "_AutoFilter.Criteria1")
                    Dim criteria2 As Object = Store.GetProperty(headerKey + "_AutoFilter.Criteria2")

                    Dim [operator] As Object = Store.GetProperty(headerKey + "_AutoFilter.Operator")

                    ' With no operator, or an operator of 0, only Criteria1 is applied, after
                    ' conversion back to the current culture.
                    If [operator] Is Nothing OrElse CInt([operator]) = 0 Then
                        If criteria1 IsNot Nothing Then rng.AutoFilter(colNumber, GetExcelFilter(criteria1))
                        Continue For
                    End If

                    Dim filterOperator As XlAutoFilterOperator = CType(CInt([operator]), XlAutoFilterOperator)

                    Select Case filterOperator
                        Case XlAutoFilterOperator.xlFilterValues
                            If criteria1 IsNot Nothing Then
                                ' Criteria1 is split on commas, so a saved value that itself
                                ' contains a comma is applied as separate values.
                                rng.AutoFilter(colNumber, Split(CStr(criteria1), ","), filterOperator)
                            ElseIf criteria2 IsNot Nothing Then
                                If IsDate(criteria2) Then
                                    ' A date is rewritten as MM/dd/yyyy in the invariant culture
                                    ' before it is passed as the date array.
                                    criteria2 = CDate(criteria2).ToString("MM\/dd\/yyyy", CultureInfo.InvariantCulture)
                                End If
                                rng.AutoFilter(colNumber, , filterOperator, GetFilteredDateArray(CStr(criteria2)))
                            End If

                        Case XlAutoFilterOperator.xlFilterDynamic
                            rng.AutoFilter(colNumber, CInt(criteria1), filterOperator)

                        Case XlAutoFilterOperator.xlFilterCellColor
                            rng.AutoFilter(colNumber, , filterOperator)
                            ' The operator is applied first, then the saved color is loaded into
                            ' Criteria1 of the Filter read at the top of this iteration.
                            LoadColorProperties(filter.Criteria1, headerKey, "_AutoFilter.Criteria1.")
                        Case XlAutoFilterOperator.xlFilterFontColor
                            rng.AutoFilter(colNumber, criteria1, filterOperator)
                        Case XlAutoFilterOperator.xlFilterIcon
                            Dim iconSetID As Object = Store.GetProperty(headerKey + "_AutoFilter.Criteria1.IconSet.ID")
                            Dim iconIndex As Object = Store.GetProperty(headerKey + "_AutoFilter.Criteria1.Index")

                            ' The icon set is looked up in the workbook by its saved ID, and the
                            ' icon within it by its saved index.
                            Dim iconSet As IconSet = CType(wkb.IconSets(iconSetID), IconSet)
                            rng.AutoFilter(colNumber, iconSet.Item(iconIndex), filterOperator)
                        Case XlAutoFilterOperator.xlFilterNoFill
                            rng.AutoFilter(colNumber, , filterOperator)
                        Case XlAutoFilterOperator.xlFilterNoIcon
                            rng.AutoFilter(colNumber, , filterOperator)
                        Case Else
                            ' Each criterion is passed only when it was saved, so either one can
                            ' be left out of the AutoFilter call.
                            If IsNothing(criteria1) And IsNothing(criteria2) Then
                                rng.AutoFilter(colNumber, , filterOperator)
                            ElseIf IsNothing(criteria2) Then
                                rng.AutoFilter(colNumber, GetExcelFilter(criteria1), filterOperator)
                            ElseIf IsNothing(criteria1) Then
                                rng.AutoFilter(colNumber, , filterOperator, GetExcelFilter(criteria2))
                            Else
                                rng.AutoFilter(colNumber, GetExcelFilter(criteria1), filterOperator, GetExcelFilter(criteria2))
                            End If
                    End Select

                    filter = Nothing
                Catch ex As COMException
                    ' A COMException affects only its own column. The message is shown only when
                    ' the application displays alerts, and the loop then goes on to the next
                    ' column.
                    If lo.Application.DisplayAlerts Then MsgBox(ex.Message + vbCrLf + vbCrLf + ex.StackTrace, MsgBoxStyle.Exclamation, "AutoFilter Load")
                End Try
            Next
        End Sub

        ''' <summary>
        ''' Saves the table style name and the four stripe and column flags under the empty header
        ''' key. On Error Resume Next skips any property that fails to read.
        ''' </summary>
        Private Shared Sub SaveTableDesign(lo As ListObject)
            On Error Resume Next

            Store.AddSaveValue("", "TableStyle.Name", CType(lo.TableStyle, TableStyle).Name)
            Store.AddSaveValue("", "ShowTableStyleColumnStripes", lo.ShowTableStyleColumnStripes)
            Store.AddSaveValue("", "ShowTableStyleFirstColumn", lo.ShowTableStyleFirstColumn)
            ' The key "ShowShowTableStyleLastColumn" is matched exactly by LoadTableDesign, so
            ' both must be changed together.
            Store.AddSaveValue("", "ShowShowTableStyleLastColumn", lo.ShowTableStyleLastColumn)
            Store.AddSaveValue("", "ShowTableStyleRowStripes", lo.ShowTableStyleRowStripes)
        End Sub
        ''' <summary>
        ''' Restores the style and the flags saved by SaveTableDesign, setting each one only when
        ''' its key is present.
        ''' </summary>
        Private Shared Sub LoadTableDesign(lo As ListObject)
            Dim propValue As Object
            ' The style is set in its own Try, so a style name that cannot be applied does not
            ' stop the flags from being restored.
            Try
                propValue = Store.GetProperty("_TableStyle.Name")
                If propValue IsNot Nothing Then lo.TableStyle = propValue
            Catch ex As COMException

            End Try

            ' The flags share one Try, so the first COM failure skips the remaining flags and
            ' shows a message.
            Try
                propValue = Store.GetProperty("_ShowTableStyleColumnStripes")
                If propValue IsNot Nothing Then lo.ShowTableStyleColumnStripes = CBool(propValue)
                propValue = Store.GetProperty("_ShowTableStyleFirstColumn")
                If propValue IsNot Nothing Then lo.ShowTableStyleFirstColumn = CBool(propValue)
                propValue = Store.GetProperty("_ShowShowTableStyleLastColumn")
                If propValue IsNot Nothing Then lo.ShowTableStyleLastColumn = CBool(propValue)
                propValue = Store.GetProperty("_ShowTableStyleRowStripes")
                If propValue IsNot Nothing Then lo.ShowTableStyleRowStripes = CBool(propValue)
            Catch ex As COMException
                MsgBox(ex.Message + vbCrLf + vbCrLf + ex.StackTrace, MsgBoxStyle.Exclamation, "Column Table Design Restore")
            End Try
        End Sub
        ''' <summary>
        ''' Window settings can only be read from the active window, so the table's sheet is
        ''' activated for the read with events turned off.
        ''' </summary>
        Private Shared Sub SaveWindowProperties(lo As ListObject)
            Dim xla As Application = lo.Application

            Dim currentWindow As Window = xla.ActiveWindow
            Dim currentSheet As Object = xla.ActiveSheet

            Dim rng As Range = lo.Range
            Dim xlaEventsFlag As Boolean = xla.EnableEvents
            If xlaEventsFlag Then xla.EnableEvents = False
            Try
                rng.Worksheet.Activate()
                Dim win As Window = xla.ActiveWindow

                Store.AddSaveValue("", "ActiveWindow.DisplayGridlines", win.DisplayGridlines)

                Store.AddSaveValue("", "ActiveWindow.FreezePanes", win.FreezePanes)

                Store.AddSaveValue("", "ActiveWindow.Split", win.Split)
                ' The split row and column are stored relative to the table's first row and
                ' column. For a window SplitRow of 5 with the table starting at row 3, 2 is saved.
                Store.AddSaveValue("", "ActiveWindow.SplitRow", win.SplitRow - rng.Row)
                Store.AddSaveValue("", "ActiveWindow.SplitColumn", win.SplitColumn - rng.Column)

                win = Nothing
            Catch ex As COMException
                ' Returning from the Catch still runs the Finally block, so the original sheet,
                ' window and event setting are restored on failure as well.
                Return
            Finally
                ' The previous sheet is activated through late binding because ActiveSheet is
                ' typed as Object.
                CallByName(currentSheet, "Activate", CallType.Method)
                currentWindow.Activate()
                If xlaEventsFlag Then xla.EnableEvents = xlaEventsFlag
            End Try
        End Sub
        ''' <summary>
        ''' Reapplies gridlines, freeze panes or split to the active window, using a saved address
        ''' to decide whether anything is restored.
        ''' </summary>
        Private Shared Sub LoadWindowProperties(lo As ListObject)
            Dim rng As Range = lo.Range
            Dim ws As Worksheet = rng.Worksheet

            Dim address As String = Nothing
            ' The address is looked up first under RowNum, then under the first column's header,
            ' then under the second column's header when the table has more than one column.
            If Store.GetProperty("_RowNum_Address") IsNot Nothing Then
                address = Store.GetStringProperty("_RowNum_Address")
            ElseIf Store.GetProperty(CStr(CType(rng.Cells(1, 1), Range).Value) + "_Address") IsNot Nothing Then
                address = Store.GetStringProperty(CStr(CType(rng.Cells(1, 1), Range).Value) + "_Address")
            ElseIf rng.Columns.Count > 1 AndAlso Store.GetProperty(CStr(CType(rng.Cells(1, 2), Range).Value) + "_Address") IsNot Nothing Then
                address = Store.GetStringProperty(CStr(CType(rng.Cells(1, 2), Range).Value) + "_Address")
            End If

            ' Without a saved address the method returns before touching the window, so gridlines
            ' are not restored either.
            If String.IsNullOrEmpty(address) Then Return

            Dim win As Window = lo.Application.ActiveWindow
            Dim displayGridlines As Boolean = Store.GetBooleanProperty("_ActiveWindow.DisplayGridlines")

            If win.DisplayGridlines <> displayGridlines Then win.DisplayGridlines = displayGridlines

            ' Freeze panes and split are restored only when the sheet holds exactly one table,
            ' because the saved positions are relative to that table.
            Dim afOneTable As Boolean = (ws.ListObjects.Count = 1)
            Dim freezePanes As Boolean = afOneTable AndAlso Store.GetBooleanProperty("_ActiveWindow.FreezePanes")
            Dim split As Boolean = afOneTable AndAlso Store.GetBooleanProperty("_ActiveWindow.Split")

            If freezePanes Or split Then
                Dim addressRange As Range = ws.Range(address)
                Dim col As Integer = addressRange.Column
                Dim row As Integer = addressRange.Row

                Dim item As Object
                Dim splitRow As Object = Store.GetProperty("_ActiveWindow.SplitRow")
                Dim splitColumn As Object = Store.GetProperty("_ActiveWindow.SplitColumn")

                ' The saved offset is turned back into a sheet row by adding the table's first
                ' row. An offset of 2 with the table at row 3 gives 5. A missing offset gives 0,
                ' and so does one where the address row plus the offset is 0 or less.
                If splitRow Is Nothing Then
                    splitRow = 0
                ElseIf row + CInt(splitRow) <= 0 Then
                    splitRow = 0
                Else
                    item = CInt(splitRow) + rng.Row
                    splitRow = CInt(item)
                    If CInt(item) < 0 Then splitRow = 0
                End If

                If splitColumn Is Nothing Then
                    splitColumn = 0
                ElseIf col + CInt(splitColumn) <= 0 Then
                    splitColumn = 0
                Else
                    item = CInt(splitColumn) + rng.Column
                    splitColumn = CInt(item)
                    If CInt(item) < 0 Then splitColumn = 0
                End If

                If freezePanes Then
                    ' Freezing uses the cell just below and to the right of the split. A split row
                    ' of 5 with column 0 selects A6, which freezes rows 1 to 5.
                    CType(ws.Cells(CInt(splitRow) + 1, CInt(splitColumn) + 1), Range).[Select]()
                    win.FreezePanes = True
                Else
                    ' Freeze is turned off before SplitColumn and SplitRow are set and Split is
                    ' enabled, so the window shows a plain split instead of frozen panes.
                    win.FreezePanes = False

                    win.SplitColumn = CInt(splitColumn)
                    win.SplitRow = CInt(splitRow)
                    win.Split = True
                End If
            End If
        End Sub

#End Region

    End Class
End Namespace
