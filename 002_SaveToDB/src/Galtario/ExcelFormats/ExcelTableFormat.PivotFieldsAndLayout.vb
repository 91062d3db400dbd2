' Saves and restores the layout of an Excel pivot table through the shared Store. The Save
' routines walk axes, fields and items, and pass each non-default setting to Store.AddSaveValue as
' a key plus a property path such as PivotItems("x").Visible. LoadFormat reads a named set back
' and reapplies it under ManualUpdate in a fixed order: existing filters and placements are
' cleared first, then table-level layout and grouping, then page, axis and data fields, sort
' order, items and alignments. OLAP tables take separate paths throughout, working through
' CubeField objects and, for data-field calculations, through command bar button state after a
' cell is selected.
Imports System.Globalization
Imports Galtario.Core
Imports Galtario.Data
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports System.Reflection

Namespace Galtario.ExcelFormats

Partial Friend NotInheritable Class ExcelTableFormat

    ''' <summary>
    ''' Walks every cell of every line on the column axis. A cell whose whole worksheet column is
    ''' hidden is stored under its field caption, with a path naming its item by SourceNameStandard;
    ''' e.g. item "Q1" of field "Quarter" gives key "Quarter" and path
    ''' PivotItems("Q1").Range.EntireColumn.Hidden. For a visible grand-total cell only its column
    ''' width is passed, under an empty key, once per such cell.
    ''' </summary>
    Private Shared Sub SaveFormatHiddenColumns(ByVal pt As Excel.PivotTable)
        Dim keyName As String
        Dim pivotItemName As String

        For Each pivotLine As Excel.PivotLine In pt.PivotColumnAxis.PivotLines
            Dim cells As Excel.PivotLineCells = pivotLine.PivotLineCells
            For j As Integer = 1 To cells.Count
                Dim c As Excel.PivotCell = cells(j)
                Dim rng As Excel.Range = c.Range
                If rng.EntireColumn.Hidden Then
                    keyName = c.PivotField.Caption
                    ' InvariantCulture keeps the generated path text independent of the user's
                    ' locale settings.
                    pivotItemName = String.Format(CultureInfo.InvariantCulture, "PivotItems(""{0}"").", c.PivotItem.SourceNameStandard)
                    Store.AddSaveValue(keyName, pivotItemName & "Range.EntireColumn.Hidden", True)
                Else
                    Select Case c.PivotCellType
                        Case Excel.XlPivotCellType.xlPivotCellGrandTotal
                            Store.AddSaveValue("", "GrandTotal.Range.ColumnWidth", rng.ColumnWidth)
                    End Select
                End If
            Next j
        Next pivotLine

    End Sub

    ''' <summary>
    ''' Same walk as SaveFormatHiddenColumns, but over the row axis, and only hidden rows are
    ''' recorded; no grand-total size is stored here.
    ''' </summary>
    Private Shared Sub SaveFormatHiddenRows(ByVal pt As Excel.PivotTable)
        Dim keyName As String
        Dim pivotItemName As String

        For Each pivotLine As Excel.PivotLine In pt.PivotRowAxis.PivotLines
            Dim cells As Excel.PivotLineCells = pivotLine.PivotLineCells
            For j As Integer = 1 To cells.Count
                Dim c As Excel.PivotCell = cells(j)
                If (c.Range.EntireRow.Hidden) Then
                    keyName = c.PivotField.Caption
                    pivotItemName = String.Format(CultureInfo.InvariantCulture, "PivotItems(""{0}"").", c.PivotItem.SourceNameStandard)
                    Store.AddSaveValue(keyName, pivotItemName & "Range.EntireRow.Hidden", True)
                End If
            Next j
        Next pivotLine

    End Sub

    ''' <summary>
    ''' Records which items of one field are filtered, choosing what to store by the field's mode. A
    ''' single-select page field stores only its current page. A filter that includes new items
    ''' stores the hidden items, otherwise the visible ones are listed. A field with all items
    ''' visible stores nothing about visibility. Every value goes under columnName.
    ''' </summary>
    Friend Shared Sub SavePivotFieldItems(ByVal pf As Excel.PivotField, ByVal columnName As String, ByVal isOLAP As Boolean)
        ' Despite the name, this is true exactly when the field sits in the page (filter) area.
        Dim isMultiDimension As Boolean = pf.Orientation = Excel.XlPivotFieldOrientation.xlPageField

        If isOLAP Then
            Dim cubeField As Excel.CubeField = pf.CubeField
            ' A single-select OLAP page filter is fully described by CurrentPageName, so nothing
            ' else is saved for it.
            If isMultiDimension AndAlso Not cubeField.EnableMultiplePageItems Then
                Store.AddSaveValue(columnName, "CurrentPageName", pf.CurrentPageName)
                Exit Sub
            End If

            If cubeField.AllItemsVisible Then
                ' nothing to do
            ElseIf isMultiDimension Then
                Dim i As Integer = 0
                ' Indices are 1-based and consecutive; e.g. visible members A and B yield
                ' CurrentPageList(1)=A and CurrentPageList(2)=B.
                For Each itemName As String In pf.VisibleItemsList
                    i = i + 1
                    Store.AddSaveValue(columnName, String.Format(CultureInfo.InvariantCulture, "CurrentPageList({0})", i), itemName)
                Next itemName
            Else
                ' When new items join the filter automatically, the hidden list is stored;
                ' otherwise the visible list is stored.
                If cubeField.IncludeNewItemsInFilter Then
                    Dim i As Integer = 0
                    For Each itemName As String In pf.HiddenItemsList
                        i = i + 1
                        Store.AddSaveValue(columnName, String.Format(CultureInfo.InvariantCulture, "HiddenItemsList({0})", i), itemName)
                    Next itemName
                Else
                    Dim i As Integer = 0
                    For Each itemName As String In pf.VisibleItemsList
                        i = i + 1
                        Store.AddSaveValue(columnName, String.Format(CultureInfo.InvariantCulture, "VisibleItemsList({0})", i), itemName)
                    Next itemName
                End If
            End If
        Else
            ' Expand/collapse state (ShowDetail) is only saved for fields on the row or column
            ' axis, so it is false for page fields.
            Dim useShowDetail As Boolean = (pf.Orientation = Excel.XlPivotFieldOrientation.xlRowField _
                 OrElse pf.Orientation = Excel.XlPivotFieldOrientation.xlColumnField)
            If isMultiDimension AndAlso Not pf.EnableMultiplePageItems Then
                ' CurrentPage is cast to a PivotItem so the page is stored by its
                ' SourceNameStandard.
                Store.AddSaveValue(columnName, "CurrentPage", DirectCast(pf.CurrentPage, Excel.PivotItem).SourceNameStandard)
                Exit Sub
            End If

            If pf.AllItemsVisible Then
                ' nothing to do
            ElseIf isMultiDimension Then
                ' For a multi-select page field only visible items are marked, and the method
                ' returns without any ShowDetail pass.
                For Each pi As Excel.PivotItem In pf.PivotItems()
                    Dim prefix As String = String.Format(CultureInfo.InvariantCulture, "PivotItems(""{0}"").", pi.SourceNameStandard)
                    If pi.Visible Then
                        Store.AddSaveValue(columnName, prefix & "Visible", True)
                    End If
                Next pi
                Exit Sub
            Else
                ' Hidden items are listed here, then control falls through to the ShowDetail pass
                ' below.
                If pf.IncludeNewItemsInFilter Then
                    For Each pi As Excel.PivotItem In pf.PivotItems()
                        Dim prefix As String = String.Format(CultureInfo.InvariantCulture, "PivotItems(""{0}"").", pi.SourceNameStandard)
                        If Not pi.Visible Then Store.AddSaveValue(columnName, prefix & "Hidden", True)
                    Next pi
                Else
                    ' The visible-items branch saves Visible and ShowDetail in one pass and exits
                    ' early, so the general ShowDetail loop below does not store the collapse
                    ' flags a second time.
                    For Each pi As Excel.PivotItem In pf.VisibleItems()
                        Dim prefix As String = String.Format(CultureInfo.InvariantCulture, "PivotItems(""{0}"").", pi.SourceNameStandard)
                        Store.AddSaveValue(columnName, prefix & "Visible", True)
                        If useShowDetail Then
                            If Not pi.ShowDetail Then
                                Store.AddSaveValue(columnName, prefix & "ShowDetail", False)
                            End If
                        End If
                    Next pi
                    Exit Sub
                End If
            End If

            ' Reached when all items are visible or after the hidden-items branch. Only False is
            ' stored, so an item with no entry is expanded.
            If useShowDetail Then
                For Each pi As Excel.PivotItem In pf.PivotItems()
                    If pi.ShowDetail = False Then
                        Dim prefix As String = String.Format(CultureInfo.InvariantCulture, "PivotItems(""{0}"").", pi.SourceNameStandard)
                        Store.AddSaveValue(columnName, prefix & "ShowDetail", False)
                    End If
                Next pi
            End If
        End If
    End Sub

    ''' <summary>
    ''' Stores the calculation shown for a data field and, for calculations relative to another
    ''' field, the base field and base item it refers to. For OLAP the value read from
    ''' pf.Calculation is replaced by GetRangeCalculation, which inspects the application UI after
    ''' selecting the field's first data cell.
    ''' </summary>
    Friend Shared Sub SavePivotDataField(ByVal pf As Excel.PivotField, ByVal columnName As String, ByVal isOLAP As Boolean)
        Dim calculationType As Excel.XlPivotFieldCalculation = pf.Calculation

        If isOLAP Then
            Dim application As Excel.Application = pf.Application
            ' We need to disable events because using Range.Select causes
            ' application-level events to fire 
            Dim saveEnableEvents As Boolean = application.EnableEvents
            ' Events are only switched off when they were on; the Finally block turns them back on
            ' even if Select or the lookup throws.
            If saveEnableEvents Then
                application.EnableEvents = False
            End If
            Try
                ' we have to select one cell as there is no way to check these settings through a pivot field object 
                ' which would be based on clicked cell...
                ' DO NOT TRY with entire first row: results in very slow execution (and 
                ' very misleading results - possibly 'showDetail' prevails in this case)
                CType(pf.DataRange.Cells(1, 1), Excel.Range).Select()
                ' GetRangeCalculation reads command bar button state, which follows the current
                ' selection, so the Select above must run first.
                calculationType = GetRangeCalculation(application)
                Store.AddSaveValue(columnName, "Calculation", calculationType)
            Finally
                If saveEnableEvents Then
                    application.EnableEvents = saveEnableEvents
                End If
            End Try
        Else
            Try
                ' Calculations that depend on a base field store its source name; those that also
                ' need a base item store that as well.
                If calculationType <> Excel.XlPivotFieldCalculation.xlNoAdditionalCalculation Then
                    Dim baseField As Excel.PivotField
                    Select Case calculationType
                        Case Excel.XlPivotFieldCalculation.xlRunningTotal, Excel.XlPivotFieldCalculation.xlRankAscending, Excel.XlPivotFieldCalculation.xlRankDecending, Excel.XlPivotFieldCalculation.xlPercentOfParent, Excel.XlPivotFieldCalculation.xlPercentRunningTotal
                            baseField = DirectCast(pf.BaseField, Excel.PivotField)
                            If baseField Is Nothing Then
                                ' With no base field the whole method returns, so Calculation is
                                ' not stored in this case.
                                Exit Sub
                            End If
                            Store.AddSaveValue(columnName, "BaseField.SourceName", baseField.SourceName)
                        Case Excel.XlPivotFieldCalculation.xlDifferenceFrom, Excel.XlPivotFieldCalculation.xlPercentOf, Excel.XlPivotFieldCalculation.xlPercentDifferenceFrom
                            Dim baseItem As Excel.PivotItem
                            baseField = DirectCast(pf.BaseField, Excel.PivotField)
                            baseItem = DirectCast(pf.BaseItem, Excel.PivotItem)
                            If baseField Is Nothing OrElse baseItem Is Nothing Then
                                Exit Sub
                            End If
                            Store.AddSaveValue(columnName, "BaseField.SourceName", baseField.SourceName)
                            Store.AddSaveValue(columnName, "BaseItem.SourceName", baseItem.SourceName)
                    End Select
                End If
                ' Reached for xlNoAdditionalCalculation and any calculation not listed above; e.g.
                ' xlPercentOfTotal stores only Calculation. A COMException anywhere in the block
                ' skips all remaining saves.
                Store.AddSaveValue(columnName, "Calculation", calculationType)
            Catch exc As COMException
                ' ignore: BaseField is out of reach
            End Try
        End If

    End Sub

    ' determines correct calculation type for a Range Field
    Friend Shared Function GetRangeCalculation(ByVal app As Excel.Application) As Excel.XlPivotFieldCalculation
        Dim cb As CommandBarButton = Nothing
        ' The ids are checked in array order. The first control that exists and is pressed decides
        ' the result, through the pairing in the Select Case below.
        Dim ids As Integer() = {16734, 16735, 16736, 16737, 16739, _
            16740, 16748}

        For Each id As Integer In ids
            cb = DirectCast(app.CommandBars.FindControl(, id), CommandBarButton)
            If cb IsNot Nothing AndAlso cb.State = MsoButtonState.msoButtonDown Then
                Select Case id
                    Case 16734
                        Return Excel.XlPivotFieldCalculation.xlNoAdditionalCalculation
                    Case 16735
                        Return Excel.XlPivotFieldCalculation.xlPercentOfTotal
                    Case 16736
                        Return Excel.XlPivotFieldCalculation.xlPercentOfColumn
                    Case 16737
                        Return Excel.XlPivotFieldCalculation.xlPercentOfRow
                    Case 16739
                        Return Excel.XlPivotFieldCalculation.xlPercentOfParentRow
                    Case 16740
                        Return Excel.XlPivotFieldCalculation.xlPercentOfParentColumn
                    Case 16748
                        Return Excel.XlPivotFieldCalculation.xlIndex
                End Select
            End If
        Next id
        ' If no listed control is found or pressed, the field is treated as having no additional
        ' calculation.
        Return Excel.XlPivotFieldCalculation.xlNoAdditionalCalculation
    End Function

    ''' <summary>
    ''' Returns False without touching the table when setName is empty or the Store holds no
    ''' properties for it; otherwise reapplies everything and returns True. The workbook is reached
    ''' through the table's worksheet parent. loadedColumns is filled by LoadPropertiesCache and
    ''' then handed to the field loaders.
    ''' </summary>
    Friend Shared Function LoadFormat(ByVal pt As Excel.PivotTable, ByVal setName As String, ByVal dataSheetName As String) As Boolean
        Dim loadedColumns As List(Of String)
        Dim isOLAP As Boolean
        Dim cubeFields As Dictionary(Of String, Excel.CubeField)

        If String.IsNullOrEmpty(setName) Then
            Return False
        End If

        loadedColumns = New List(Of String)
        Dim wb As Excel.Workbook = DirectCast(DirectCast(pt.Parent, Excel.Worksheet).Parent, Excel.Workbook)
        Store.LoadPropertiesCache(wb, setName, dataSheetName, loadedColumns)
        If Not Store.HasLoadedProperties() Then
            Return False
        End If

        isOLAP = pt.PivotCache.OLAP
        ' Cube fields are keyed by name without regard to case; the dictionary stays empty for
        ' non-OLAP tables.
        cubeFields = New Dictionary(Of String, Excel.CubeField)(StringComparer.OrdinalIgnoreCase)
        If isOLAP Then
            For Each cubeField As Excel.CubeField In pt.CubeFields
                cubeFields(cubeField.Name) = cubeField
            Next
        End If

        ' ManualUpdate defers refreshing the table while the many changes below are made, and is
        ' set back to False at the end.
        pt.ManualUpdate = True

        ' The reset runs first so that every later step starts from a table with no placed fields
        ' and no filters.
        LoadPivotResetLayout(pt, isOLAP)
        LoadPivotLayout(pt, isOLAP)
        LoadPivotGroupFields(pt, loadedColumns)

        LoadPivotPageFields(pt, isOLAP, cubeFields, loadedColumns)
        LoadPivotAxes(pt, isOLAP, cubeFields, loadedColumns)
        LoadPivotDataFields(pt, isOLAP, cubeFields, loadedColumns)
        LoadPivotSortOrder(pt)
        LoadPivotItems(pt, isOLAP)
        LoadPivotAlignments(pt)

        pt.ManualUpdate = False
        Return True
    End Function

    ''' <summary>
    ''' Moves fields back to hidden and clears their filters, skipping the data pseudo-field. OLAP
    ''' tables are handled through the cube field of every pivot field; non-OLAP tables only walk
    ''' the visible fields.
    ''' </summary>
    Private Shared Sub LoadPivotResetLayout(ByVal pt As Excel.PivotTable, ByVal isOLAP As Boolean)
        Dim dataPivotField As Excel.PivotField = pt.DataPivotField
        Dim dataFieldName As String = If(dataPivotField Is Nothing, Nothing, dataPivotField.Name)
        If isOLAP Then
            ' Clear all filters on fields with visible filters
            For Each pf As Excel.PivotField In pt.PivotFields()
                If pf.Name = dataFieldName Then
                    Continue For
                End If
                Dim cubeField As Excel.CubeField = pf.CubeField
                Select Case cubeField.Orientation
                    Case Excel.XlPivotFieldOrientation.xlHidden
                        If Not cubeField.AllItemsVisible Then
                            ' this will happen if page filter field wasn't used
                            pf.ClearAllFilters()
                        End If
                    Case Excel.XlPivotFieldOrientation.xlDataField
                        ' Data cube fields are hidden without clearing any filter.
                        cubeField.Orientation = Excel.XlPivotFieldOrientation.xlHidden
                    Case Excel.XlPivotFieldOrientation.xlPageField
                        ' if left visible, Excel restores multiple items
                        pf.ClearAllFilters()
                        cubeField.Orientation = Excel.XlPivotFieldOrientation.xlHidden
                    Case Else
                        If Not cubeField.AllItemsVisible Then
                            pf.ClearAllFilters()
                        End If
                        cubeField.Orientation = Excel.XlPivotFieldOrientation.xlHidden
                End Select
            Next
        Else
            ' Filters are cleared only for fields on the row, column or page axes. Each field
            ' reached here is then hidden.
            For Each pf As Excel.PivotField In pt.VisibleFields
                If pf.Name = dataFieldName Then
                    Continue For
                End If
                Select Case pf.Orientation
                    Case Excel.XlPivotFieldOrientation.xlHidden
                        ' nothing
                    Case Excel.XlPivotFieldOrientation.xlDataField
                        ' nothing
                    Case Else
                        If Not pf.AllItemsVisible Then
                            pf.ClearAllFilters()
                        End If
                End Select
                pf.Orientation = Excel.XlPivotFieldOrientation.xlHidden
            Next
        End If
    End Sub

    ''' <summary>
    ''' Applies table-level settings in order: table style name, row layout, then the generic
    ''' property groups from the Store.
    ''' </summary>
    Private Shared Sub LoadPivotLayout(ByVal pt As Excel.PivotTable, ByVal isOLAP As Boolean)
        ' default table style
        Dim propertyValue As Object = Store.GetProperty("_TableStyle2.Name")
        If propertyValue IsNot Nothing Then
            ' TableStyle2 may be a name string or a style object, so its name is read directly or
            ' late-bound through CallByName. The style is only assigned when the stored name
            ' differs.
            If Not propertyValue.Equals(If(TypeOf pt.TableStyle2 Is String, pt.TableStyle2, CallByName(pt.TableStyle2, "Name", CallType.Get))) Then
                Try
                    pt.TableStyle2 = propertyValue
                Catch comExc As COMException
                    ' table style does not exist
                End Try
            End If
        End If

        ' default row layout
        propertyValue = Store.GetProperty("_LayoutRowDefault")
        If propertyValue IsNot Nothing Then
            Try
                ' The stored value is converted to an Integer layout type; values Excel rejects
                ' are ignored.
                pt.RowAxisLayout(CInt(propertyValue))
            Catch comExc As COMException
                'LayoutRowType property not valid
            End Try
        End If

        ' Base properties are applied first, then either the OLAP-only set or the regular set.
        Store.LoadObjectProperties(pt, "", "", Properties.PivotTableBase)
        If isOLAP Then
            Store.LoadObjectProperties(pt, "", "", Properties.PivotTableOLAP)
        Else
            Store.LoadObjectProperties(pt, "", "", Properties.PivotTable)
        End If
    End Sub

    ''' <summary>
    ''' First builds a map from source column to grouping parameters from the cached properties. It
    ''' then places each grouped field on its saved row or column axis and groups it from its first
    ''' data cell.
    ''' </summary>
    Private Shared Sub LoadPivotGroupFields(ByVal pt As Excel.PivotTable, ByVal loadedColumns As List(Of String))
        ' Load group fields before everything else because they will mess up sort order.
        ' (eg by month group field gets sorted in alphabetic order instead of age order)
        Dim groups As Dictionary(Of String, GroupParameters) = New Dictionary(Of String, GroupParameters)()
        ' cache group setting
        For Each columnName As String In loadedColumns
            ' Was column grouped and if so, by what parameter?
            Dim propertyValue As Object = Store.GetProperty(columnName & "_GroupBy")
            Dim groupParams As GroupParameters = Nothing
            If propertyValue IsNot Nothing Then
                ' grouped by interval
                groupParams = New GroupParameters() With {.GroupBy = CDbl(propertyValue)}
                groups(columnName) = groupParams
            Else
                propertyValue = Store.GetProperty(columnName & "_GroupPeriod")
                If propertyValue IsNot Nothing Then
                    ' grouped by date part
                    Dim parentValue As Object = Store.GetProperty(columnName & "_GroupParent")
                    ' Date-part groupings can point to a parent column through _GroupParent, so
                    ' several saved columns merge into one entry; e.g. Date_Months and Date_Years
                    ' with parent Date both set flags on Date's entry.
                    Dim parentColumnName As String = If(parentValue Is Nothing, columnName, CStr(parentValue))
                    If Not groups.TryGetValue(parentColumnName, groupParams) Then
                        groupParams = New GroupParameters()
                        groups(parentColumnName) = groupParams
                    End If
                    groupParams(CStr(propertyValue)) = True
                End If
            End If
        Next columnName

        Dim dataPivotField As Excel.PivotField = pt.DataPivotField
        Dim dataFieldName As String = If(dataPivotField Is Nothing, Nothing, dataPivotField.Name)

        ' group fields
        For Each pf As Excel.PivotField In pt.PivotFields
            If pf.Name = dataFieldName Then
                Continue For
            End If
            Dim columnName As String = pf.SourceName
            Dim groupParams As GroupParameters = Nothing
            ' The lookup uses the field's SourceName as the column name; fields without a cached
            ' grouping are left untouched.
            If groups.TryGetValue(columnName, groupParams) Then
                Dim propertyValue As Object = Store.GetProperty(columnName & "_Orientation")
                If propertyValue IsNot Nothing Then
                    Dim orientation As Excel.XlPivotFieldOrientation
                    ' Category fields must be in row or column axis, otherwise grouping 
                    ' will raise an error.
                    orientation = CType(propertyValue, Excel.XlPivotFieldOrientation)
                    If orientation = Excel.XlPivotFieldOrientation.xlColumnField OrElse orientation = Excel.XlPivotFieldOrientation.xlRowField Then
                        pf.Orientation = orientation
                        Dim rngItem As Excel.Range = CType(pf.DataRange.Cells(1, 1), Excel.Range)
                        Try
                            If groupParams.GroupByPeriod Then
                                ' The Periods argument of Range.Group is a seven-element Boolean
                                ' array ordered seconds, minutes, hours, days, months, quarters,
                                ' years, matching the flags passed here.
                                rngItem.Group(, , , New Boolean() {groupParams.GroupBySeconds, groupParams.GroupByMinutes, groupParams.GroupByHours, groupParams.GroupByDays, groupParams.GroupByMonths, groupParams.GroupByQuarters, groupParams.GroupByYears})
                            Else
                                ' Numeric grouping passes only the By step; start and end are left
                                ' for Excel to choose.
                                rngItem.Group(, , groupParams.GroupBy)
                            End If
                        Catch exc As COMException
                            ' A failed grouping shows the COM error text to the user, and the loop
                            ' continues with the next field.
                            MsgBox(exc.Message)
                        End Try
                    End If
                End If
            End If
        Next pf

    End Sub

End Class

End Namespace
