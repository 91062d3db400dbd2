' Links Excel pivot tables to the table (ListObject) they summarize. Double-clicking a value cell
' filters the source table down to the rows behind it. Typing into value cells writes each new
' value back into the connected table, then refreshes the pivot. SheetPivotTableUpdate turns
' EnableDataValueEditing on only when an edit can be traced to rows: a plain Sum data field and no
' page filter letting several items through. Filters move between methods as dictionaries from
' source field name to item strings, built by GetPivotTablePageValues and GetPivotTableAxisValues
' and applied by FilterListObject. IsPivotCellUpdated is the state shared between the write-back
' refresh and the next update event.
Imports Galtario.ExcelFormats
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports System.ComponentModel
Imports System.Globalization

Namespace SaveToDB.ExcelApp
Friend NotInheritable Class dbPivotTable

    ''' <summary>
    ''' Set by SheetChangePivotTable just before its RefreshTable, so the next SheetPivotTableUpdate
    ''' call clears it and returns at once instead of re-checking editability; it is cleared again
    ''' if the refresh raises a COMException.
    ''' </summary>
    Private Shared IsPivotCellUpdated As Boolean

    ''' <summary>
    ''' Every member is Shared, so the class is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

#Region " Overridable functions "

    ''' <summary>
    ''' Acts only on a data-value cell of a pivot whose base is a ListObject on a visible sheet;
    ''' returns False for any other cell. The page and axis items of the cell become column
    ''' criteria, the source table is filtered by them and its sheet is activated. Setting cancel
    ''' tells Excel to skip its own double-click handling.
    ''' </summary>
    Friend Shared Function TryPivotTableDoubleClick(ByVal cell As Excel.Range, ByRef cancel As Boolean) As Boolean

        If Not TableViews.DvOptions.ShowDoubleClickPivot Then Return False

        Dim wc As New WorksheetContext(cell)
        Dim pt As PivotTable = wc.GetPivotTable(cell)
        If pt Is Nothing Then Return False
        Dim pc As PivotCell = cell.PivotCell
        ' Header, label and total cells have other PivotCellType values and fall through to
        ' Excel's default behavior.
        If pc Is Nothing OrElse pc.PivotCellType <> XlPivotCellType.xlPivotCellValue Then Return False

        Dim lo As ListObject = pt.BaseListObject
        If lo Is Nothing Then Return False

        ' A source table on a hidden sheet is left alone, since its sheet could not be shown to
        ' the user.
        If CType(lo.Parent, Worksheet).Visible <> XlSheetVisibility.xlSheetVisible Then Return False

        Dim filter As New Dictionary(Of String, List(Of String))
        ' With addAllItems False, page fields showing all items add no entry, so FilterListObject
        ' clears the filter on those columns.
        GetPivotTablePageValues(pt, filter, False)
        ' Row and column items are added after the page values and overwrite any page entry for
        ' the same field.
        GetPivotTableAxisValues(pc, filter)
        FilterListObject(lo, filter, Nothing)
        CType(lo.Parent, Worksheet).Activate()

        cancel = True

    End Function

    ''' <summary>
    ''' Keeps EnableDataValueEditing in step with whether a cell edit can be mapped to source rows,
    ''' and returns False on every path. The order matters: the one-shot flag is consumed first,
    ''' OLAP pivots are skipped, page date formats are aligned, and then the page-item and
    ''' data-field checks decide.
    ''' </summary>
    Friend Shared Function SheetPivotTableUpdate(ByVal sh As Object, ByVal pt As PivotTable) As Boolean

        ' Consumes the flag set around the write-back refresh, so that refresh does not toggle
        ' editing again.
        If IsPivotCellUpdated Then
            IsPivotCellUpdated = False
            Return False
        End If

        If pt.PivotCache.OLAP Then Return False

        Dim orgEditable As Boolean = pt.EnableDataValueEditing
        ' Page date formats are aligned before any page value is read for filtering.
        If Not FixPageFieldNumberFormats(pt) Then
            If orgEditable Then pt.EnableDataValueEditing = False
            Return False
        End If

        ' If a page field lets more than one item with records through, a value cell sums rows for
        ' several page items and cannot be written back.
        If HasMultiplePageItems(pt) Then
            If orgEditable Then pt.EnableDataValueEditing = False
            Return False
        End If

        Dim editable As Boolean = False
        ' Editing is allowed if at least one data field is a plain Sum with no "show values as"
        ' calculation over a non-calculated field; SheetChangePivotTable applies the same test to
        ' each edited cell's own data field.
        For Each df As PivotField In CType(pt.DataFields, PivotFields)
            If df.Function = XlConsolidationFunction.xlSum AndAlso df.Calculation = XlPivotFieldCalculation.xlNoAdditionalCalculation AndAlso Not CType(pt.PivotFields(df.SourceName), PivotField).IsCalculated Then
                editable = True
                Exit For
            End If
        Next
        If Not editable Then
            If orgEditable Then pt.EnableDataValueEditing = False
            Return False
        End If

        ' The property is written only when its value actually changes.
        If Not orgEditable Then pt.EnableDataValueEditing = True
        Return False

    End Function

    ''' <summary>
    ''' For each column of the connected table whose first data row has list validation, adds the
    ''' list's values as pivot items, so the pivot can offer them even when no rows hold them yet.
    ''' Because of On Error Resume Next, a failing statement is skipped and the next one runs.
    ''' </summary>
    Friend Shared Sub AddValidationListItems(pt As PivotTable)

        On Error Resume Next

        ' The source table is the object connected to the pivot's DbListObject, not the pivot's
        ' own cache.
        Dim dblo As DbListObject = DbListObjects.GetDbListObject(pt)
        Dim dblo_m As DbListObject = dblo.ConnectedObject
        Dim lo_m As ListObject = dblo_m.ListObject

        Dim r1 As Range = lo_m.DataBodyRange
        ' An empty table has no DataBodyRange, so its insert row is checked for validation
        ' instead.
        If r1 Is Nothing Then r1 = lo_m.InsertRowRange

        Dim xl As Excel.Application = dblo_m.Application
        Dim da As Boolean = xl.DisplayAlerts
        Dim ee As Boolean = xl.EnableEvents
        ' Events and alerts are off only for the SpecialCells call and are then restored.
        ' SpecialCells raises an error when no cell has validation; under Resume Next, r2 then
        ' stays Nothing and the sub exits.
        If ee Then xl.EnableEvents = False
        If da Then xl.DisplayAlerts = False
        Dim r2 As Range = CType(r1.Rows(1), Range).SpecialCells(XlCellType.xlCellTypeAllValidation)
        If ee Then xl.EnableEvents = ee
        If da Then xl.DisplayAlerts = da

        If r2 Is Nothing Then Exit Sub

        ' Trims the validated cells to the table's own columns.
        r2 = dblo_m.Application.Intersect(r1, r2)
        If r2 Is Nothing Then Exit Sub

        ' Offset from sheet column to 1-based ListColumns index: with the table starting in column
        ' D (4), fo is 3 and sheet column 6 is list column 3.
        Dim fo As Integer = r1.Column - 1

        ' ManualUpdate holds back recalculation while items are added, and is released after the
        ' loop.
        pt.ManualUpdate = True

        For Each rv As Range In r2.Columns

            Dim v As Validation = rv.Validation
            If v Is Nothing OrElse v.Type <> XlDVType.xlValidateList Then Continue For

            Dim f As String = v.Formula1
            Dim list_values As BindingList(Of Object) = dbValidation.GetValidationValues(dblo_m.DbWorkbook, f)

            Dim lc_name As String = lo_m.ListColumns(rv.Column - fo).Name
            Dim pf As PivotField = CType(pt.PivotFields(lc_name), PivotField)
            If pf.IsCalculated Then Continue For

            Dim pitems As PivotItems = CType(pf.PivotItems, PivotItems)
            ' Seeded with the existing items' standard names, so a list value already present, or
            ' repeated in the list, is added only once.
            Dim null_items As New HashSet(Of String)

            For Each pitem As PivotItem In pitems
                null_items.Add(pitem.SourceNameStandard)
            Next

            ' lvtype is 0 until the first non-null list value is seen, then 1 for dates or 2 for
            ' anything else; that first value decides the formatting for the rest of the list.
            Dim lvtype As Integer = 0
            For Each lvalue As Object In list_values
                If lvalue Is Nothing Then Continue For
                If lvtype = 0 Then lvtype = If(TypeOf lvalue Is DateTime, 1, 2)

                Dim s As String
                If lvtype = 1 Then
                    ' Dates are added in invariant M/d/yyyy form, e.g. 5 March 2010 becomes
                    ' "3/5/2010".
                    s = CDate(lvalue).ToString("M/d/yyyy", CultureInfo.InvariantCulture)
                Else
                    s = lvalue.ToString()
                End If

                If Not null_items.Contains(s) Then
                    null_items.Add(s)
                    pitems.Add(s)
                End If

            Next

            ' For date lists, every item of the field gets a dd.MM.yyyy caption (e.g.
            ' "05.03.2010"), not just the new ones; Date.Parse reads pitem.Value with the current
            ' culture.
            If lvtype = 1 Then
                For Each pitem As PivotItem In pitems
                    pitem.Caption = Date.Parse(pitem.Value).ToString("dd.MM.yyyy", CultureInfo.InvariantCulture)
                Next
            End If

        Next

        pt.ManualUpdate = False

    End Sub

    ''' <summary>
    ''' Returns False when the change is not in an editable pivot table, so other handlers can
    ''' process it, and True once the pivot owns the change, whether or not anything was written.
    ''' Each qualifying value cell gets criteria from the page and its own row/column items. The
    ''' matching row of the connected table is updated, or a new row is added, and the pivot is then
    ''' refreshed.
    ''' </summary>
    Friend Shared Function SheetChangePivotTable(ByVal wc As WorksheetContext, ByVal target As Excel.Range) As Boolean

        If Not wc.HasEditablePivotTables() Then Return False

        Dim pt As PivotTable = wc.GetPivotTable(target)
        If pt Is Nothing Then Return False

        If Not pt.EnableDataValueEditing Then Return False

        Dim pc As PivotCell = Nothing
        Try
            ' Reading PivotCell can raise a COMException; the change is then treated as handled
            ' with nothing written.
            pc = CType(target.Cells(1), Excel.Range).PivotCell
        Catch ex As System.Runtime.InteropServices.COMException
            Return True
        End Try

        If pc Is Nothing OrElse pc.PivotCellType <> XlPivotCellType.xlPivotCellValue Then Return True

        Dim r As Excel.Range = wc.Application.Intersect(target, pt.DataBodyRange)
        ' The whole target must lie inside the data body; a paste that spills outside it writes
        ' nothing.
        If r Is Nothing OrElse r.Address <> target.Address Then Return True

        Dim dblo As DbListObject = DbListObjects.GetDbListObject(pt).ConnectedObject
        Dim lo_m As ListObject = Nothing
        ' Writing back needs a real table as the source; a source that is itself a pivot table
        ' gets no update.
        If Not dblo.IsPivotTable Then lo_m = dblo.ListObject
        If lo_m Is Nothing Then Return True

        Dim filter As New Dictionary(Of String, List(Of String))
        ' addAllItems True lists every item with records for all-items page fields; if any page
        ' field yields more than one value, rows cannot be targeted unambiguously and nothing is
        ' written.
        If GetPivotTablePageValues(pt, filter, True) Then Return True

        Dim dfc As Integer = CType(pt.DataFields, PivotFields).Count
        If dfc = 0 Then Return True

        ' With several data fields, Excel adds a Values field that counts as a column field but
        ' contributes no column item, so one is subtracted. Example: two column fields, the Values
        ' field and three data fields give a count of 3 and a cfc of 2.
        Dim cfc As Integer = CType(pt.ColumnFields, PivotFields).Count - If(dfc > 1, 1, 0)
        Dim rfc As Integer = CType(pt.RowFields, PivotFields).Count

        For Each c As Excel.Range In target.Cells

            pc = c.PivotCell
            ' Requiring one item per row field and per column field means the criteria fix every
            ' axis field to a single value.
            If pc Is Nothing OrElse _
               pc.PivotCellType <> XlPivotCellType.xlPivotCellValue OrElse _
               pc.ColumnItems.Count <> cfc OrElse _
               pc.RowItems.Count <> rfc Then Continue For

            Dim df As PivotField = pc.DataField
            If Not (df.Function = XlConsolidationFunction.xlSum AndAlso df.Calculation = XlPivotFieldCalculation.xlNoAdditionalCalculation AndAlso Not CType(pt.PivotFields(df.SourceName), PivotField).IsCalculated) Then Continue For

            ' A fresh copy of the page filter per cell keeps one cell's axis values out of the
            ' next cell's criteria.
            Dim crit As New Dictionary(Of String, List(Of String))(filter)
            GetPivotTableAxisValues(pc, crit)

            If lo_m IsNot Nothing Then
                UpdateListObjectValue(lo_m, pc.DataField.SourceName, c.Value(), crit, dblo.CommandValues)
            End If

        Next

        If lo_m IsNot Nothing Then

            Try
                ' Set before RefreshTable so the update event fired by the refresh is ignored
                ' once; cleared if the refresh fails, so a later real update is not skipped.
                IsPivotCellUpdated = True ' disable SheetPivotTableUpdate event
                pt.RefreshTable()
            Catch ex As System.Runtime.InteropServices.COMException
                IsPivotCellUpdated = False
            End Try

        End If

        Return True

    End Function

    ''' <summary>
    ''' Clears all the pivot items where RecordCount=0
    ''' </summary>
    ''' <param name="ws">Processed worksheet</param>
    Friend Shared Function CleanPivotItems(ByVal ws As Excel.Worksheet) As Boolean

        ' Each pivot is refreshed first so record counts are current, then items with no records
        ' are deleted from every visible field except the data pivot field. "(blank)" and
        ' calculated items are kept. Returns False in all cases.
        For Each pt As PivotTable In CType(ws.PivotTables(), PivotTables)

            pt.RefreshTable()

            ' ManualUpdate defers recalculation during the deletions; the final RefreshTable
            ' applies them.
            pt.ManualUpdate = True

            Dim dpf As PivotField = pt.DataPivotField
            Dim dpf_name As String = If(dpf Is Nothing, Nothing, dpf.Name)

            With CType(pt.VisibleFields, PivotFields)
                For j As Integer = 1 To .Count

                    Dim pf As PivotField = CType(.Item(j), PivotField)
                    If String.Equals(pf.Name, dpf_name, StringComparison.Ordinal) Then Continue For

                    With CType(pf.PivotItems, PivotItems)

                        ' Items are visited from last to first, because deleting one shifts the
                        ' indexes of those after it.
                        For i As Integer = .Count To 1 Step -1

                            Dim pi As PivotItem = CType(.Item(i), PivotItem)
                            If String.Equals(pi.SourceNameStandard, "(blank)", StringComparison.Ordinal) Then Continue For

                            If pi.RecordCount = 0 AndAlso Not pi.IsCalculated Then
                                Try
                                    ' Items Excel refuses to delete are skipped silently.
                                    pi.Delete()
                                Catch ex As System.Runtime.InteropServices.COMException
                                End Try
                            End If

                        Next

                    End With
                Next
            End With

            pt.ManualUpdate = False

            pt.RefreshTable()

        Next

        Return False

    End Function
#End Region

#Region " Pivot functions "

    ''' <summary>
    ''' True when any page field lets more than one item through. A field showing all items counts
    ''' items with records, stopping at the second one. A multi-select field counts visible items
    ''' only when its displayed page value contains "(".
    ''' </summary>
    Friend Shared Function HasMultiplePageItems(ByVal pt As PivotTable) As Boolean

        ' A field with fewer than 2 items cannot be ambiguous, so its items are not counted.
        Const c_maxPageItemCount As Integer = 2

        For Each pf As PivotField In CType(pt.PageFields, PivotFields)
            If pf.AllItemsVisible Then
                Dim pitems As PivotItems = CType(pf.PivotItems, PivotItems)
                Dim n As Integer = pitems.Count
                If n >= c_maxPageItemCount Then
                    Try
                        n = 0
                        For j As Integer = 1 To pitems.Count
                            If CType(pitems.Item(j), PivotItem).RecordCount <> 0 Then
                                n += 1
                                If n > 1 Then Return True
                            End If
                        Next
                    Finally
                        ' Runs on the early Return too, dropping the reference to the COM items
                        ' collection.
                        pitems = Nothing
                    End Try
                End If
            ElseIf pf.EnableMultiplePageItems AndAlso CStr(pf.DataRange.Value()).IndexOf("("c) >= 0 Then
                Dim pitems As PivotItems = CType(pf.PivotItems, PivotItems)
                Try
                    Dim n As Integer = 0
                    For j As Integer = 1 To pitems.Count
                        If CType(pitems.Item(j), PivotItem).Visible Then
                            n += 1
                            If n > 1 Then Return True
                        End If
                    Next
                Finally
                    pitems = Nothing
                End Try
            End If
        Next

        Return False

    End Function

    ''' <summary>
    ''' Changes the date cells' NumberFormat property to the same date format as the page field date items in order to be able to filter the base ListObject
    ''' </summary>
    ''' <param name="pt">Processed PivotTable</param>
    Friend Shared Function FixPageFieldNumberFormats(ByVal pt As PivotTable) As Boolean

        ' For page fields with a selection whose first item parses as a date, makes the field's
        ' NumberFormat match how a date cell renders on the sheet, so page values compare with the
        ' table's cells. Failures skip the field, and the function returns True whatever happens.
        Dim xl As Excel.Application = Nothing
        Dim ws As Worksheet = Nothing

        For Each pf As PivotField In CType(pt.PageFields, PivotFields)

            If pf.AllItemsVisible Then Continue For

            With CType(pf.PivotItems, PivotItems)

                Dim date_value As Date
                ' With NoCurrentDateDefault, a time-only string parses to date 1/1/0001, which
                ' equals Date.MinValue; such items are not treated as dates.
                If .Count = 0 OrElse _
                   Not Date.TryParse(CType(.Item(1), PivotItem).SourceNameStandard, CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, date_value) OrElse _
                   Date.Compare(date_value.Date, Date.MinValue) = 0 Then Continue For

                Dim r As Excel.Range = pf.DataRange
                Dim pivot_nf As String = CStr(r.NumberFormat)
                If ws Is Nothing Then ws = CType(r.Parent, Worksheet)
                ' Turns the page range's format into the pattern the sheet actually shows; it is
                ' left alone if already equal.
                Dim cell_nf As String = GetDateCellNumberFormat(ws, pivot_nf)

                If cell_nf = pivot_nf Then Continue For

                Dim org_nf As String = Nothing

                ' Reading NumberFormat of a pivot field can throw; such fields are skipped.
                Try
                    org_nf = pf.NumberFormat
                Catch ex As Exception
                    Continue For
                End Try

                If cell_nf = org_nf Then Continue For

                If xl Is Nothing Then xl = ws.Application
                Dim ee As Boolean = xl.EnableEvents
                ' Events are off only while the format is set; a COMException from the assignment
                ' is ignored and events are restored in Finally.
                If ee Then xl.EnableEvents = False
                Try
                    pf.NumberFormat = cell_nf
                Catch ex As System.Runtime.InteropServices.COMException
                Finally
                    If ee Then xl.EnableEvents = ee
                End Try

            End With

        Next

        Return True

    End Function

    ''' <summary>
    ''' True when a hidden field has more than two items, or has two and the second has records;
    ''' this is the same test GetPivotTablePageValues uses for all-items page fields when
    ''' addAllItems is False.
    ''' </summary>
    Friend Shared Function HasMultipleHiddenFieldItems(ByVal pt As PivotTable) As Boolean

        For Each pf As PivotField In CType(pt.HiddenFields, PivotFields)

            With CType(pf.PivotItems(), PivotItems)
                Dim n As Integer = .Count
                If n > 2 Then Return True
                If n >= 2 AndAlso CType(.Item(2), PivotItem).RecordCount > 0 Then Return True
            End With

        Next

        Return False

    End Function

    ''' <summary>
    ''' Determines the page items of pivot table 
    ''' </summary>
    ''' <param name="pt">Processed PivotTable</param>
    ''' <param name="values">Page values</param>
    ''' <param name="addAllItems">Indicates whether only the selected items (if False) should be analyzed 
    ''' or all the items (if True) should be added to the dictionary.</param>
    ''' <returns>If True then the value of pt page doesn't 
    ''' contain an unambiguous value, when updating the base ListObject rows 
    ''' that correspond the pt page.
    ''' </returns>
    Friend Shared Function GetPivotTablePageValues(ByVal pt As PivotTable, ByVal values As IDictionary(Of String, List(Of String)), ByVal addAllItems As Boolean) As Boolean

        ' result accumulates across page fields: once any field marks ambiguity, it stays True
        ' while later fields still add their values.
        Dim result As Boolean = False

        For Each pf As PivotField In CType(pt.PageFields, PivotFields)

            If pf.AllItemsVisible Then

                Dim pitems As PivotItems = CType(pf.PivotItems, PivotItems)

                If addAllItems Then

                    Dim filter_items As New List(Of String)

                    For Each pitem As PivotItem In pitems
                        If pitem.RecordCount <> 0 Then
                            filter_items.Add(GetPivotItemValue(pitem))
                        End If
                    Next

                    ' Example: items A (5 records), B (0) and C (3) give ["A", "C"] and make the
                    ' result True.
                    result = result OrElse filter_items.Count > 1
                    values(pf.SourceName) = filter_items

                Else

                    Dim n As Integer = pitems.Count

                    ' Without listing items: more than two items is ambiguous; with exactly two,
                    ' ambiguity depends on the second item having records.
                    If n > 2 Then
                        result = True
                    ElseIf n >= 2 AndAlso CType(pitems.Item(2), PivotItem).RecordCount > 0 Then
                        result = True
                    End If
                End If

                pitems = Nothing

            ElseIf pf.EnableMultiplePageItems Then

                Dim pitems As PivotItems = CType(pf.PivotItems, PivotItems)
                Dim filter_items As New List(Of String)

                For Each pitem As PivotItem In pitems
                    If pitem.Visible Then
                        filter_items.Add(GetPivotItemValue(pitem))
                    End If
                Next
                result = result OrElse filter_items.Count > 1
                values(pf.SourceName) = filter_items

                pitems = Nothing

            Else
                ' Single-selection field: the visible item becomes a one-element criterion; if
                ' several were visible, the last one wins.
                Dim vitems As PivotItems = CType(pf.VisibleItems, PivotItems)
                For Each pitem As PivotItem In vitems
                    values(pf.SourceName) = New List(Of String)(New String() {GetPivotItemValue(pitem)})
                Next
                vitems = Nothing

            End If

        Next

        Return result

    End Function

    ''' <summary>
    ''' Each column and row item of the cell becomes a one-element criterion keyed by its field's
    ''' source name, replacing any existing entry for that field.
    ''' </summary>
    Friend Shared Sub GetPivotTableAxisValues(ByVal pc As PivotCell, ByVal values As IDictionary(Of String, List(Of String)))
        For Each pitem As PivotItem In pc.ColumnItems
            values(pitem.Parent.SourceName) = New List(Of String)(New String() {GetPivotItemValue(pitem)})
        Next
        For Each pitem As PivotItem In pc.RowItems
            values(pitem.Parent.SourceName) = New List(Of String)(New String() {GetPivotItemValue(pitem)})
        Next
    End Sub

#End Region

#Region " Private functions "
    ''' <summary>
    ''' Returns the text used to filter source rows. It returns Value when SourceNameStandard is
    ''' missing, Nothing for "(blank)" (which FilterListObject turns into a blanks filter), and the
    ''' standard name for dates. Example: a date item with standard name "3/5/2010" returns that
    ''' text even if its caption uses a local format; any other item returns Value.
    ''' </summary>
    Private Shared Function GetPivotItemValue(ByVal item As PivotItem) As String

        Dim s As String = item.SourceNameStandard
        If s Is Nothing Then
            Return item.Value
        ElseIf String.Equals(s, "(blank)", StringComparison.Ordinal) Then
            Return Nothing
        Else
            Dim dt As Date
            If Date.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then
                Return s
            End If
        End If

        Return item.Value

    End Function

    ''' <summary>
    ''' Sets one AutoFilter per table column: columns with no criterion are cleared, and empty or
    ''' null-only lists filter for blanks. Date lists go through a date-array helper, and other
    ''' lists go in as value lists. Every column name and index is recorded in columnIndexes when a
    ''' dictionary is passed.
    ''' </summary>
    Private Shared Sub FilterListObject(ByVal lo As ListObject, ByVal where As IDictionary(Of String, List(Of String)), ByVal columnIndexes As IDictionary(Of String, Integer))

        Dim lor As Excel.Range = lo.Range
        Dim fv As List(Of String) = Nothing
        For Each lc As ListColumn In lo.ListColumns
            Dim s As String = lc.Name
            Dim li As Integer = lc.Index
            If columnIndexes IsNot Nothing Then columnIndexes(s) = li
            If Not where.TryGetValue(s, fv) Then
                lor.AutoFilter(li)
            ElseIf fv Is Nothing OrElse fv.Count = 0 OrElse (fv.Count = 1 AndAlso fv(0) Is Nothing) Then
                lor.AutoFilter(li, "=")
            Else
                Dim dt As Date = Nothing
                ' dt stays at its default when the first value is not M/d/yyyy, so the date branch
                ' runs only for parsed dates: "3/5/2010" takes it, "A-100" does not.
                If fv(0) IsNot Nothing Then Date.TryParseExact(fv(0), "M/d/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, dt)
                If Date.Compare(dt.Date, Date.MinValue) > 0 Then
                    lor.AutoFilter(li, , XlAutoFilterOperator.xlFilterValues, ExcelTableFormat.GetFilteredDateArray(fv))
                Else
                    Dim nfa As Collections.Generic.List(Of String) = fv
                    ' Text-formatted columns take the raw strings. Other non-General formats
                    ' convert each value with the TEXT worksheet function in the column's local
                    ' format, so the criteria match the displayed cell text.
                    Dim nf As String = GetNumberFormatLocal(lc)
                    If String.Equals(nf, "@", StringComparison.Ordinal) Then
                        lor.AutoFilter(li, fv.ToArray(), XlAutoFilterOperator.xlFilterValues)
                    Else
                        If Not String.Equals(nf, "General", StringComparison.Ordinal) Then
                            Dim wsf As WorksheetFunction = lor.Application.WorksheetFunction
                            nfa = New List(Of String)
                            For i As Integer = 0 To fv.Count - 1
                                nfa.Add(wsf.Text(fv(i), nf))
                            Next
                        End If
                        lor.AutoFilter(li, nfa.ToArray(), XlAutoFilterOperator.xlFilterValues)
                    End If
                End If
            End If
        Next

    End Sub

#End Region

#Region " List object value setter "

    ''' <summary>
    ''' Filters the table by the criteria and counts the visible data rows. With none, a new row is
    ''' written just below the data body: command values, then criterion values, then the edited
    ''' value. With exactly one, that row's cell gets the value. With several, nothing changes.
    ''' Formula cells are never overwritten.
    ''' </summary>
    Private Shared Sub UpdateListObjectValue(ByVal lo As ListObject, ByVal field As String, ByVal value As Object, ByVal where As IDictionary(Of String, List(Of String)), ByVal commandValues As IDictionary(Of String, Object))

        Dim li_c As New Dictionary(Of String, Integer)

        FilterListObject(lo, where, li_c)

        Dim li As Integer
        ' The edited data field must be a table column, or nothing is written.
        If Not li_c.TryGetValue(field, li) Then Return

        Dim xl As Excel.Application = lo.Application
        Dim r_data As Excel.Range = lo.DataBodyRange
        Dim r As Excel.Range

        Dim r_vis As Excel.Range = Nothing
        Dim r_affected As Excel.Range = Nothing

        Try
            ' SpecialCells raises a COMException when no cells are visible; r_affected then stays
            ' Nothing and the new-row branch runs.
            r_vis = lo.Range.SpecialCells(Excel.XlCellType.xlCellTypeVisible)
            r_affected = xl.Intersect(r_vis, r_data)
        Catch ex As System.Runtime.InteropServices.COMException
        End Try

        If r_affected Is Nothing Then

            ' n is the first sheet row after the body: a body in rows 5 to 14 gives 5 + 10 = 15.
            Dim n As Integer = r_data.Row + r_data.Rows.Count
            ' fcn converts a 1-based list column index into a sheet column: fcn + cn.
            Dim fcn As Integer = r_data.Column - 1
            Dim cn As Integer

            Dim ws As Excel.Worksheet = r_data.Worksheet
            Dim ee As Boolean = xl.EnableEvents

            If ee Then xl.EnableEvents = False
            Try

                ' Command values fill columns of the same name, skipping null values and names
                ' that are not columns.
                For Each cv As KeyValuePair(Of String, Object) In commandValues
                    If cv.Value Is Nothing Then Continue For
                    If Not li_c.TryGetValue(cv.Key, cn) Then Continue For
                    CType(ws.Cells(n, fcn + cn), Excel.Range).Value() = cv.Value
                Next

                For Each cn_name As String In where.Keys
                    If Not li_c.TryGetValue(cn_name, cn) Then Continue For
                    Dim fv As List(Of String) = where(cn_name)
                    ' A column counts as a formula column when its first data cell holds a
                    ' formula, and is left for the table to fill.
                    If fv Is Nothing OrElse fv.Count = 0 OrElse IsFormulaColumn(r_data, cn) Then Continue For
                    Dim sv As String = fv(0)
                    If sv Is Nothing Then Continue For
                    r = CType(ws.Cells(n, fcn + cn), Excel.Range)
                    If r_data Is Nothing Then
                        r.Value = sv
                    Else
                        SetCellPivotValue(r, sv, lo, cn_name)
                    End If
                Next

            Finally
                If Not ee Then
                    xl.EnableEvents = True
                    xl.EnableEvents = ee
                End If
                If ee Then xl.EnableEvents = ee
            End Try

            ' The edited value is written last, into the data-field column of the new row.
            r = CType(ws.Cells(n, fcn + li), Excel.Range)
            If Not IsFormulaCell(r) Then r.Value = value

        ElseIf IsSingleRow(r_affected) Then

            ' Converts the visible sheet row into a 1-based body row: a body starting at row 5 and
            ' a visible row 9 give body row 5.
            r = CType(r_data.Cells(r_affected.Row - r_data.Row + 1, li), Excel.Range)
            If Not IsFormulaCell(r) Then r.Value = value

        End If

    End Sub

    ''' <summary>
    ''' The visible cells of a filtered table can form several areas; the range counts as one row
    ''' only if every area sits on the same single row.
    ''' </summary>
    Private Shared Function IsSingleRow(ByVal r As Excel.Range) As Boolean

        If r.Rows.Count > 1 Then Return False
        If r.Areas.Count = 1 Then Return True

        Dim rn As Integer = r.Row
        For Each rx As Excel.Range In r.Areas
            If rx.Row <> rn OrElse rx.Rows.Count > 1 Then Return False
        Next

        Return True

    End Function

    Private Shared Function IsFormulaColumn(ByVal r As Excel.Range, ByVal column As Integer) As Boolean

        If r Is Nothing Then Return False
        Return IsFormulaCell(CType(r.Cells(1, column), Excel.Range))

    End Function

    ''' <summary>
    ''' A cell counts as a formula cell when its Formula text starts with "=".
    ''' </summary>
    Private Shared Function IsFormulaCell(ByVal cell As Excel.Range) As Boolean

        Dim s As String = CStr(cell.Formula)
        Return Not (String.IsNullOrEmpty(s) OrElse s(0) <> "="c)

    End Function

    ''' <summary>
    ''' Non-numeric text that parses as an invariant date is stored as a Date, and any other
    ''' non-numeric text as text. Numeric text goes in as given unless the column is General or
    ''' text-formatted. In that case an exact match in the column is looked up by formula: a text
    ''' match is copied, keeping its stored form and format, another match supplies its typed value,
    ''' and no match writes the string.
    ''' </summary>
    Private Shared Sub SetCellPivotValue(ByVal cell As Excel.Range, ByVal value As String, ByVal lo As ListObject, ByVal columnName As String)

        If Not IsNumeric(value) Then
            Dim d As Date
            If Date.TryParse(value, CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, d) Then
                cell.Value() = d
                Exit Sub
            End If
            cell.Value() = value
            Exit Sub
        End If

        Dim cb As Excel.Range = lo.ListColumns(columnName).DataBodyRange
        Dim nf As String = CType(CType(cb.Cells(1), Excel.Range).NumberFormat, String)

        If nf <> "General" AndAlso nf <> "@" Then
            cell.Value() = value
            Exit Sub
        End If

        Dim rv As Excel.Range = cb.Find(value, ,  _
                                          XlFindLookIn.xlFormulas, _
                                          XlLookAt.xlWhole, _
                                          XlSearchOrder.xlByRows, _
                                          XlSearchDirection.xlNext, False, , False)

        If rv IsNot Nothing Then
            Dim v As Object = rv.Value()
            If TypeOf v Is String Then
                rv.Copy(cell)
            Else
                cell.Value() = v
            End If
        Else
            cell.Value() = value
        End If

    End Sub

    ''' <summary>
    ''' Returns the first data cell's NumberFormat, or "General" for a table without data rows.
    ''' </summary>
    Private Shared Function GetNumberFormat(ByVal column As ListColumn) As String

        Dim cb As Excel.Range = column.DataBodyRange
        If cb Is Nothing Then Return "General"
        cb = CType(cb.Cells(1), Excel.Range)
        Return CType(cb.NumberFormat, String)

    End Function

    ''' <summary>
    ''' Local variant for FilterListObject: it returns "General" for an empty table and otherwise
    ''' the first data cell's NumberFormatLocal.
    ''' </summary>
    Private Shared Function GetNumberFormatLocal(ByVal column As ListColumn) As String

        Dim cb As Excel.Range = column.DataBodyRange
        If cb Is Nothing Then Return "General"
        cb = CType(cb.Cells(1), Excel.Range)

        Dim s As String = CType(cb.NumberFormat, String)

        If String.Equals(s, "General", StringComparison.Ordinal) Then
            ' NumberFormatLocal is not properly working for 'General' format if any date format is assigned to cell previously
            Return s
        End If

        s = CType(cb.NumberFormatLocal, String)

        Return s

    End Function

    ''' <summary>
    ''' Returns a date pattern as the sheet renders it. Formats other than General and m/d/yyyy that
    ''' contain "d" or "y" after their first character are returned unchanged. Others are probed:
    ''' the scratch cell in row 2, column 255 is given the format and a fixed date, its text is
    ''' read, and its value and format are restored. Example: text "05.03.2010" becomes "dd.mm.yyyy"
    ''' through the chain of replacements.
    ''' </summary>
    Friend Shared Function GetDateCellNumberFormat(ByVal ws As Worksheet, ByVal numberFormat As String) As String

        Dim isGeneral As Boolean = String.Equals(numberFormat, "General", StringComparison.Ordinal)

        If Not (isGeneral OrElse String.Equals(numberFormat, "m/d/yyyy", StringComparison.Ordinal)) AndAlso _
           numberFormat.IndexOfAny(New Char() {"d"c, "y"c}) > 0 Then Return numberFormat

        Dim xl As Excel.Application = ws.Application
        Dim ee As Boolean = xl.EnableEvents

        If ee Then xl.EnableEvents = False
        Try
            Dim r As Excel.Range = CType(ws.Cells(2, 255), Excel.Range)
            Dim v As Object = r.Value()
            Dim s As String = CStr(r.NumberFormat)
            r.NumberFormat = numberFormat
            r.Value() = #3/5/2010#
            r.NumberFormat = r.NumberFormat
            Dim t As String = CStr(r.Text)
            r.Value() = v
            r.NumberFormat = s
            If t.IndexOf("3"c) > 0 Then
                numberFormat = t.Replace("2010", "yyyy").Replace("10", "yy").Replace("03", "mm").Replace("3", "m").Replace("05", "dd").Replace("5", "d")
                Return numberFormat
            End If
            ' If a General probe yields no usable text, "General" is returned. Any other format
            ' retries as General, which returns on both branches, so the recursion is at most one
            ' level deep.
            If isGeneral Then
                Return numberFormat
            End If
            Return GetDateCellNumberFormat(ws, "General")
        Finally
            ' Events are restored on every exit path, including the early Returns inside the Try.
            If ee Then xl.EnableEvents = ee
        End Try

    End Function

#End Region

End Class
End Namespace
