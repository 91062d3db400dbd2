' Restores pivot table layout from values saved in the shared Store, keyed by a column or field
' name plus a suffix such as "_Orientation" or "_Position". The page-field, axis and data-field
' loaders walk the loaded column names, move each matching field into its saved area, and then
' renumber page, row and column fields in saved order. The sort-order and item loaders work only
' on the table's VisibleFields, which excludes fields with no area. So they can affect only fields
' the earlier loaders have already placed. COM errors on a single field usually skip that field
' instead of stopping the load.
Imports Microsoft.Office.Interop
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Namespace Galtario.ExcelFormats
    Partial Friend NotInheritable Class ExcelTableFormat

        ''' <summary>
        ''' Places every loaded column whose saved orientation is page (filter) onto the filter
        ''' area. It restores the caption and then compacts the saved positions into 1, 2, 3… in
        ''' ascending order. OLAP tables look fields up in cubeFields by the saved cube field name;
        ''' other tables use a case-insensitive map of SourceName to PivotField.
        ''' </summary>
        Private Shared Sub LoadPivotPageFields(pt As Excel.PivotTable, isOLAP As Boolean, cubeFields As IDictionary(Of String, Excel.CubeField), loadedColumns As List(Of String))
            ' Sorted by the saved position so the final loop visits fields in saved order; a
            ' repeated position keeps only the last field that claimed it.
            Dim pageFields As New SortedDictionary(Of Integer, Excel.PivotField)
            Dim pivotFields As New Dictionary(Of String, Excel.PivotField)(StringComparer.OrdinalIgnoreCase)
            For Each pf As Excel.PivotField In pt.PivotFields
                ' If two fields share a SourceName, the later one wins.
                pivotFields(pf.SourceName) = pf
            Next
            For Each item As String In loadedColumns
                Dim orientation = Store.GetProperty(item & "_Orientation")
                If orientation IsNot Nothing Then
                    Dim o As Excel.XlPivotFieldOrientation = CType(orientation, Excel.XlPivotFieldOrientation)
                    If o = Excel.XlPivotFieldOrientation.xlPageField Then
                        Dim fieldName As String
                        If isOLAP Then
                            fieldName = Store.GetStringProperty(item & "_CubeField.Name")
                        Else
                            fieldName = Store.GetStringProperty(item & "_SourceName")
                        End If
                        If Not String.IsNullOrEmpty(fieldName) Then
                            Dim panelField As Excel.PivotField = Nothing
                            Dim cubeField As Excel.CubeField = Nothing
                            If isOLAP AndAlso cubeFields.TryGetValue(fieldName, cubeField) Then
                                Try
                                    ' For a cube field, setting the orientation is what adds its
                                    ' PivotFields to the table; the last entry of that collection
                                    ' is then used as the field to caption and reorder.
                                    cubeField.Orientation = o
                                    With cubeField.PivotFields
                                        panelField = .Item(.Count)
                                    End With
                                Catch ex As COMException
                                    ' A field Excel refuses to move is skipped entirely, so it
                                    ' gets no caption and no position.
                                    Continue For
                                End Try
                            ElseIf Not isOLAP AndAlso pivotFields.TryGetValue(fieldName, panelField) Then
                                Try
                                    panelField.Orientation = o
                                Catch ex As COMException
                                    Continue For
                                End Try
                            Else
                                Continue For
                            End If
                            Dim caption = Store.GetStringProperty(item & "_Caption")
                            If Not String.IsNullOrEmpty(caption) Then
                                panelField.Caption = caption
                            End If
                            ' Page positions are saved under "_CubeField.Position" for OLAP tables
                            ' and "_Position" otherwise.
                            Dim position = Store.GetProperty(item & If(isOLAP, "_CubeField.Position", "_Position"))
                            ' Only a positive Double is accepted; CInt rounds it, so 2.5 becomes 2
                            ' by banker's rounding.
                            If position IsNot Nothing AndAlso TypeOf position Is Double AndAlso CInt(position) > 0 Then
                                pageFields(CInt(position)) = panelField
                            End If
                        End If
                    End If
                End If
            Next
            ' Saved positions may have gaps. For example, saved positions 3, 7 and 5 are visited
            ' as 3, 5, 7 and assigned 1, 2, 3. This keeps each assigned position within the
            ' current number of page fields.
            Dim newPosition As Integer = 0
            For Each pf As Excel.PivotField In pageFields.Values
                newPosition += 1
                If isOLAP Then
                    pf.CubeField.Position = newPosition
                Else
                    pf.Position = newPosition
                End If
            Next
        End Sub

        ''' <summary>
        ''' Works like the page-field loader, but for row and column fields, each numbered
        ''' separately. It also reapplies saved formatting to each field's DataRange. The position
        ''' key is "_Position" for OLAP and non-OLAP tables alike.
        ''' </summary>
        Private Shared Sub LoadPivotAxes(pt As Excel.PivotTable, isOLAP As Boolean, cubeFields As IDictionary(Of String, Excel.CubeField), loadedColumns As List(Of String))
            Dim columnFields As New SortedDictionary(Of Integer, Excel.PivotField)
            Dim rowFields As New SortedDictionary(Of Integer, Excel.PivotField)
            Dim pivotFields As New Dictionary(Of String, Excel.PivotField)(StringComparer.OrdinalIgnoreCase)
            For Each pf As Excel.PivotField In pt.PivotFields
                pivotFields(pf.SourceName) = pf
            Next
            For Each item As String In loadedColumns
                Dim orientation = Store.GetProperty(item & "_Orientation")
                If orientation IsNot Nothing Then
                    Dim o As Excel.XlPivotFieldOrientation = CType(orientation, Excel.XlPivotFieldOrientation)
                    If o = Excel.XlPivotFieldOrientation.xlRowField OrElse o = Excel.XlPivotFieldOrientation.xlColumnField Then
                        Dim fieldName As String
                        If isOLAP Then
                            fieldName = Store.GetStringProperty(item & "_CubeField.Name")
                        Else
                            fieldName = Store.GetStringProperty(item & "_SourceName")
                        End If
                        If Not String.IsNullOrEmpty(fieldName) Then
                            Dim axisField As Excel.PivotField = Nothing
                            Dim cubeField As Excel.CubeField = Nothing
                            If isOLAP AndAlso cubeFields.TryGetValue(fieldName, cubeField) Then
                                Try
                                    cubeField.Orientation = o
                                    With cubeField.PivotFields
                                        axisField = .Item(.Count)
                                    End With
                                Catch ex As COMException
                                    Continue For
                                End Try
                            ElseIf Not isOLAP AndAlso pivotFields.TryGetValue(fieldName, axisField) Then
                                Try
                                    axisField.Orientation = o
                                Catch ex As COMException
                                    Continue For
                                End Try
                            Else
                                Continue For
                            End If
                            Dim caption = Store.GetStringProperty(item & "_Caption")
                            If Not String.IsNullOrEmpty(caption) Then
                                axisField.Caption = caption
                            End If
                            Dim position = Store.GetProperty(item & "_Position")
                            If position IsNot Nothing AndAlso TypeOf position Is Double AndAlso CInt(position) > 0 Then
                                If o = Excel.XlPivotFieldOrientation.xlRowField Then
                                    rowFields(CInt(position)) = axisField
                                ElseIf o = Excel.XlPivotFieldOrientation.xlColumnField Then
                                    columnFields(CInt(position)) = axisField
                                End If
                            End If
                            ' The data range exists only once the field sits on an axis, so this
                            ' runs after the orientation is set; the row and column property sets
                            ' are chosen by the field's area.
                            Dim range = axisField.DataRange
                            If o = Excel.XlPivotFieldOrientation.xlRowField Then
                                Store.LoadObjectProperties(range, item, "_", Properties.PivotFieldRowRange)
                            ElseIf o = Excel.XlPivotFieldOrientation.xlColumnField Then
                                Store.LoadObjectProperties(range, item, "_", Properties.PivotFieldColumnRange)
                            End If
                        End If
                    End If
                End If
            Next
            ' Columns and rows are compacted independently. For example, saved row positions 2 and
            ' 9 become rows 1 and 2, whatever the column numbering is.
            Dim newPosition As Integer = 0
            For Each pf As Excel.PivotField In columnFields.Values
                newPosition += 1
                If isOLAP Then
                    pf.CubeField.Position = newPosition
                Else
                    pf.Position = newPosition
                End If
            Next
            newPosition = 0
            For Each pf As Excel.PivotField In rowFields.Values
                newPosition += 1
                If isOLAP Then
                    pf.CubeField.Position = newPosition
                Else
                    pf.Position = newPosition
                End If
            Next
        End Sub

        ''' <summary>
        ''' Adds every loaded column saved as a data (Values) field. The caption falls back to the
        ''' column name when none was saved. OLAP tables turn the cube field itself into a data
        ''' field. Other tables create a new data field with AddDataField, using the saved summary
        ''' function and calculation, plus a base field or item where the calculation uses one.
        ''' </summary>
        Private Shared Sub LoadPivotDataFields(pt As Excel.PivotTable, isOLAP As Boolean, cubeFields As IDictionary(Of String, Excel.CubeField), loadedColumns As List(Of String))
            Dim pivotFields As New Dictionary(Of String, Excel.PivotField)(StringComparer.OrdinalIgnoreCase)
            For Each pf As Excel.PivotField In pt.PivotFields
                pivotFields(pf.SourceName) = pf
            Next
            For Each item As String In loadedColumns
                Dim orientation = Store.GetProperty(item & "_Orientation")
                If orientation IsNot Nothing AndAlso CType(orientation, Excel.XlPivotFieldOrientation) = Excel.XlPivotFieldOrientation.xlDataField Then
                    ' Both branches look up the saved "_SourceName": in cubeFields for OLAP
                    ' tables, in the SourceName map otherwise.
                    Dim fieldName = Store.GetStringProperty(item & "_SourceName")
                    If Not String.IsNullOrEmpty(fieldName) Then
                        Dim calculation = Store.GetProperty(item & "_Calculation")
                        Dim numberFormat = Store.GetStringProperty(item & "_NumberFormat")
                        Dim caption = Store.GetStringProperty(item & "_Caption")
                        If caption Is Nothing Then caption = item
                        If isOLAP Then
                            Dim cubeField As Excel.CubeField = Nothing
                            If cubeFields.TryGetValue(fieldName, cubeField) Then
                                cubeField.Orientation = Excel.XlPivotFieldOrientation.xlDataField
                                cubeField.Caption = caption
                                ' The PivotField is fetched by the cube field's name so number
                                ' format and calculation can be applied; those are PivotField
                                ' properties, not CubeField ones.
                                Dim pf As Excel.PivotField = pt.PivotFields(cubeField.Name)
                                If Not String.IsNullOrEmpty(numberFormat) Then
                                    pf.NumberFormat = numberFormat
                                End If
                                If calculation IsNot Nothing Then
                                    Dim defCalc As Excel.XlPivotFieldCalculation = Excel.XlPivotFieldCalculation.xlNoAdditionalCalculation
                                    ' Equals on the boxed enum is true only when the stored object
                                    ' has this enum type and value, so any other stored
                                    ' calculation is assigned.
                                    If Not defCalc.Equals(calculation) Then
                                        pf.Calculation = CType(calculation, Excel.XlPivotFieldCalculation)
                                    End If
                                End If
                            End If
                        Else
                            Dim pivotField As Excel.PivotField = Nothing
                            If pivotFields.TryGetValue(fieldName, pivotField) Then
                                Dim f = Store.GetProperty(item & "_Function")
                                ' Defaults are sum with no additional calculation, so a field
                                ' saved without these keys still becomes a plain sum.
                                If f Is Nothing Then f = Excel.XlConsolidationFunction.xlSum
                                If calculation Is Nothing Then calculation = Excel.XlPivotFieldCalculation.xlNoAdditionalCalculation
                                Try
                                    Dim pf = pt.AddDataField(pivotField, caption, CType(f, Excel.XlConsolidationFunction))
                                    If Not String.IsNullOrEmpty(numberFormat) Then
                                        pf.NumberFormat = numberFormat
                                    End If
                                    pf.Calculation = CType(calculation, Excel.XlPivotFieldCalculation)
                                    ' Difference and percent-of calculations compare against a
                                    ' base field and base item, while running totals, percent of
                                    ' parent and ranks use only a base field; other calculations
                                    ' need neither.
                                    Select Case CType(calculation, Excel.XlPivotFieldCalculation)
                                        Case Excel.XlPivotFieldCalculation.xlDifferenceFrom, Excel.XlPivotFieldCalculation.xlPercentOf, Excel.XlPivotFieldCalculation.xlPercentDifferenceFrom
                                            Dim baseField = Store.GetProperty(item & "_BaseField.SourceName")
                                            Dim baseItem = Store.GetProperty(item & "_BaseItem.SourceName")
                                            ' A base field or item Excel rejects is ignored and
                                            ' the data field keeps its calculation; a COM failure
                                            ' in AddDataField or the property setters above is
                                            ' shown to the user, and loading goes on with the next
                                            ' column.
                                            Try
                                                If baseField IsNot Nothing Then
                                                    pf.BaseField = baseField
                                                End If
                                                If baseItem IsNot Nothing Then
                                                    pf.BaseItem = baseItem
                                                End If
                                            Catch ex As COMException
                                            End Try
                                        Case Excel.XlPivotFieldCalculation.xlRunningTotal, Excel.XlPivotFieldCalculation.xlPercentOfParent, Excel.XlPivotFieldCalculation.xlPercentRunningTotal, Excel.XlPivotFieldCalculation.xlRankAscending, Excel.XlPivotFieldCalculation.xlRankDecending
                                            Dim baseField = Store.GetProperty(item & "_BaseField.SourceName")
                                            Try
                                                If baseField IsNot Nothing Then
                                                    pf.BaseField = baseField
                                                End If
                                            Catch ex As COMException
                                            End Try
                                    End Select
                                Catch ex As COMException
                                    MsgBox(ex.Message)
                                End Try
                            End If
                        End If
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Reapplies saved automatic sorting to every visible row and column field, reading keys
        ''' prefixed with the field's SourceName. When a pivot line was saved, AutoSortEx is used
        ''' with that line and custom subtotal. Otherwise AutoSort is used when only an order was
        ''' saved. Fields with neither are left as they are.
        ''' </summary>
        Private Shared Sub LoadPivotSortOrder(pt As Excel.PivotTable)
            Dim df As Excel.PivotField = pt.DataPivotField
            ' The Values pseudo-field is excluded by name; with no data field, didf is Nothing,
            ' and VB's string comparison treats that as an empty string.
            Dim didf = If(df IsNot Nothing, df.Name, Nothing)
            For Each field As Excel.PivotField In pt.VisibleFields
                If field.Name <> didf Then
                    Dim name = field.SourceName
                    Dim o = field.Orientation
                    If o = Excel.XlPivotFieldOrientation.xlRowField OrElse o = Excel.XlPivotFieldOrientation.xlColumnField Then
                        Dim autoSortOrder = Store.GetProperty(name & "_AutoSortOrder")
                        Dim autoSortField = Store.GetStringProperty(name & "_AutoSortField")
                        Dim pivotLine = Store.GetProperty(name & "_AutoSortPivotLine")
                        Dim customSubtotal = Store.GetProperty(name & "_AutoSortCustomSubtotal")
                        Try
                            If pivotLine IsNot Nothing Then
                                field.AutoSortEx(CInt(autoSortOrder), autoSortField, pivotLine, customSubtotal)
                            ElseIf autoSortOrder IsNot Nothing Then
                                field.AutoSort(CInt(autoSortOrder), autoSortField)
                            End If
                        Catch ex As COMException
                            ' A COM failure is shown to the user and the loop goes on with the
                            ' next field.
                            MsgBox(ex.Message)
                        End Try
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Restores item filters for every visible field except the Values pseudo-field, choosing
        ''' the OLAP or non-OLAP routine once for the whole table.
        ''' </summary>
        Private Shared Sub LoadPivotItems(pt As Excel.PivotTable, isOLAP As Boolean)
            Dim df As Excel.PivotField = pt.DataPivotField
            Dim didf = If(df IsNot Nothing, df.Name, Nothing)
            If isOLAP Then
                For Each field As Excel.PivotField In pt.VisibleFields
                    If field.Name <> didf Then
                        LoadOlapPivotItems(field)
                    End If
                Next
            Else
                For Each field As Excel.PivotField In pt.VisibleFields
                    If field.Name <> didf Then
                        LoadNonOlapPivotItems(field)
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Restores the filter state of one OLAP row, column or page field from keys prefixed with
        ''' the field's caption. So the caption restored earlier must match the one in use when the
        ''' values were saved. Data and hidden fields fall through the Select Case untouched.
        ''' </summary>
        Private Shared Sub LoadOlapPivotItems(pf As Excel.PivotField)
            Dim orientation = pf.Orientation
            Select Case orientation
                Case Excel.XlPivotFieldOrientation.xlColumnField, Excel.XlPivotFieldOrientation.xlRowField, Excel.XlPivotFieldOrientation.xlPageField
                    Dim isPageField As Boolean = orientation = Excel.XlPivotFieldOrientation.xlPageField
                    Dim cf = pf.CubeField
                    Dim fieldName = pf.Caption
                    If isPageField Then
                        ' Clearing first stops an existing page selection from surviving into the
                        ' restored one.
                        pf.ClearAllFilters()
                        Dim multiPageItems = Store.GetProperty(fieldName & "_CubeField.EnableMultiplePageItems")
                        If multiPageItems IsNot Nothing Then
                            cf.EnableMultiplePageItems = CBool(multiPageItems)
                            ' With single selection, the saved current page is selected directly;
                            ' a name Excel rejects is ignored.
                            If Not CBool(multiPageItems) Then
                                Dim pagename = Store.GetStringProperty(fieldName & "_CurrentPageName")
                                If Not String.IsNullOrEmpty(pagename) Then
                                    Try
                                        cf.CurrentPageName = pagename
                                    Catch ex As COMException
                                    End Try
                                End If
                            End If
                        End If
                        ' Single-selection page fields are finished at this point; only
                        ' multi-selection ones continue to the item lists.
                        If Not cf.EnableMultiplePageItems Then Exit Sub
                    End If
                    Dim allItemsVisible = Store.GetProperty(fieldName & "_CubeField.AllItemsVisible")
                    ' Item lists are read only when the field was saved with some items filtered
                    ' out and with an IncludeNewItemsInFilter value.
                    If allItemsVisible IsNot Nothing AndAlso Not CBool(allItemsVisible) Then
                        Dim includeNewItemsInFilter = Store.GetProperty(fieldName & "_CubeField.IncludeNewItemsInFilter")
                        If includeNewItemsInFilter IsNot Nothing Then
                            Dim pattern As String
                            ' Page fields always use the saved page list. Row and column fields
                            ' use the hidden list when new items are included, and the visible
                            ' list otherwise.
                            If isPageField Then
                                pattern = fieldName & "_CurrentPageList({0})"
                            ElseIf CBool(includeNewItemsInFilter) Then
                                pattern = fieldName & "_HiddenItemsList({0})"
                            Else
                                pattern = fieldName & "_VisibleItemsList({0})"
                            End If
                            Dim items As List(Of String) = New List(Of String)
                            Dim i As Integer = 0
                            ' Reads numbered keys from 1 upward until the first missing one. For
                            ' example, keys "(1)" and "(2)" present with "(3)" absent yield two
                            ' items, and anything after a gap is not read. The invariant culture
                            ' keeps the index digits the same on every system.
                            Do
                                i += 1
                                Dim item = Store.GetProperty(String.Format(System.Globalization.CultureInfo.InvariantCulture, pattern, i))
                                If item Is Nothing Then
                                    Exit Do
                                End If
                                items.Add(CStr(item))
                            Loop
                            ' Set before the lists are applied, since it decides whether the list
                            ' that follows names the visible or the hidden items.
                            cf.IncludeNewItemsInFilter = CBool(includeNewItemsInFilter)
                            If isPageField Then
                                ' An empty list leaves the field's current items as they are.
                                If items.Count > 0 Then
                                    pf.VisibleItemsList = items.ToArray()
                                End If
                            Else
                                If CBool(includeNewItemsInFilter) Then
                                    If items.Count > 0 Then
                                        pf.HiddenItemsList = items.ToArray()
                                    End If
                                Else
                                    If items.Count > 0 Then
                                        pf.VisibleItemsList = items.ToArray()
                                    End If
                                End If
                            End If
                        End If
                    End If
            End Select
        End Sub

    End Class
End Namespace
