' Moves per-column format properties of an Excel table between workbook storage, XML text and the
' live table. LoadFormatXML reads (column, property, value) rows from a data sheet and writes each
' as an escaped column element tagged with its value's type name. SaveFormatXML parses such
' elements back into typed values and saves them through the Store save array.
' LoadPropertiesCacheFromXml fills the Store property cache from the same element shape.
' LoadFormulasOnly loads a set's cached properties and applies visibility, wrapping, sort, filters
' and totals to a ListObject. Numbers, booleans and dates go through the invariant culture, so
' text written on one locale parses back on another.
Imports System.Globalization
Imports System.Text
Imports System.Xml

Imports Excel = Microsoft.Office.Interop.Excel

Imports Galtario.Core

Namespace Galtario.ExcelFormats
Partial Friend NotInheritable Class ExcelTableFormat
    ''' <summary>
    ''' Applies a saved property set to the table and returns True, or returns False when setName is
    ''' empty or Store reports that no properties were loaded. Column settings are read from the
    ''' cache by keys of the form column name plus "_" plus property name, the same keys
    ''' LoadPropertiesCacheFromXml builds.
    ''' </summary>
    Friend Shared Function LoadFormulasOnly(lo As Excel.ListObject, _
                                            setName As String, _
                                            dataSheetName As String) As Boolean
        If String.IsNullOrEmpty(setName) Then Return False

        ' From here on, a failing statement is skipped and the next one runs, so a failing Excel
        ' call does not stop the remaining steps and the function still returns True.
        On Error Resume Next

        Dim sheet_ As Excel.Worksheet = lo.Parent
        Dim wb_ As Excel.Workbook = sheet_.Parent
        Dim app_ As Excel.Application = lo.Application

        Dim loadedColumns As New List(Of String)
        ' The cache must be loaded before the property lookups below; loadedColumns is passed in
        ' for Store to fill and is then handed to RestoreFormulaColumns.
        Store.LoadPropertiesCache(wb_, setName, dataSheetName, loadedColumns)

        If Not Store.HasLoadedProperties Then Return False

        ' This runs before ListColumns is enumerated, so the lists built below cover the table's
        ' columns as they stand after this call.
        RestoreFormulaColumns(lo, loadedColumns)

        ' A table with only a header row has no DataBodyRange, so the wrap lists stay empty and
        ' the wrap step below is skipped.
        Dim hasBodyRange As Boolean = (lo.DataBodyRange IsNot Nothing)
        Dim v As Object

        Dim columnList As New List(Of String)
        Dim hiddenColumns As New List(Of Excel.ListColumn)
        Dim visibleColumns As New List(Of Excel.ListColumn)
        Dim wrapColumns As New List(Of Excel.ListColumn)
        Dim nowrapColumns As New List(Of Excel.ListColumn)

        For Each [cObj] As Excel.ListColumn In lo.ListColumns
            Dim colName As String = [cObj].Name
            columnList.Add(colName)
            v = Store.GetProperty(colName & "_EntireColumn.Hidden")
            ' Only a stored Boolean True counts; a missing property (Nothing) or any other value
            ' puts the column in the visible list.
            If True.Equals(v) Then
                hiddenColumns.Add([cObj])
            Else
                visibleColumns.Add([cObj])
            End If
            If hasBodyRange Then
                v = Store.GetProperty(colName & "_WrapText")
                If True.Equals(v) Then
                    wrapColumns.Add([cObj])
                Else
                    nowrapColumns.Add([cObj])
                End If
            End If
        Next

        ' The table's columns are first set to the majority state, then the minority is switched
        ' with one call on a Union of their ranges. Example: 5 columns, 3 visible and 2 hidden
        ' gives 3 >= 2, so all 5 are unhidden and the union of the 2 is hidden. A tie takes this
        ' branch.
        If visibleColumns.Count >= hiddenColumns.Count Then
            lo.Range.EntireColumn.Hidden = False
            If hiddenColumns.Count > 0 Then
                Dim uRange As Excel.Range = hiddenColumns(0).Range
                For i As Integer = 1 To hiddenColumns.Count - 1
                    uRange = app_.Union(uRange, hiddenColumns(i).Range)
                Next
                uRange.EntireColumn.Hidden = True
            End If
        Else
            lo.Range.EntireColumn.Hidden = True
            If visibleColumns.Count > 0 Then
                Dim uRange As Excel.Range = visibleColumns(0).Range
                For i As Integer = 1 To visibleColumns.Count - 1
                    uRange = app_.Union(uRange, visibleColumns(i).Range)
                Next
                uRange.EntireColumn.Hidden = False
            End If
        End If

        If hasBodyRange Then
            ' Same majority rule as for visibility, applied to WrapText on the data body only.
            ' Example: 1 wrap and 4 nowrap columns sets the whole body to False and then the
            ' single wrap column to True.
            If nowrapColumns.Count >= wrapColumns.Count Then
                lo.DataBodyRange.WrapText = False
                If wrapColumns.Count > 0 Then
                    Dim uRange As Excel.Range = wrapColumns(0).DataBodyRange
                    For i As Integer = 1 To wrapColumns.Count - 1
                        uRange = app_.Union(uRange, wrapColumns(i).DataBodyRange)
                    Next
                    uRange.WrapText = True
                End If
            Else
                lo.DataBodyRange.WrapText = True
                If nowrapColumns.Count > 0 Then
                    Dim uRange As Excel.Range = nowrapColumns(0).DataBodyRange
                    For i As Integer = 1 To nowrapColumns.Count - 1
                        uRange = app_.Union(uRange, nowrapColumns(i).DataBodyRange)
                    Next
                    uRange.WrapText = False
                End If
            End If
        End If

        ' Sort, filters and totals are applied after visibility and wrapping, and each receives
        ' the full column name list in table order.
        LoadSortProperties(lo, columnList, False)

        LoadAutoFilters(lo, columnList)

        LoadListTotals(lo, columnList)

        Return True
    End Function

    ''' <summary>
    ''' Returns one line per stored row, or an empty string when LoadArray gives Nothing. Rows whose
    ''' value has an unsupported type are left out.
    ''' </summary>
    Friend Shared Function LoadFormatXML(wb As Excel.Workbook, dataSheetName As String, setName As String) As String
        Dim strBuilder As New StringBuilder

        ' The array is read as 1-based and three columns wide: column name, property name, value.
        Dim values As Array = Galtario.ExcelStorage.WorkbookAsDB.LoadArray(wb, dataSheetName, Store.DataKey(setName), 3)

        If values IsNot Nothing Then
            Dim invalidList As String = String.Empty

            For i As Integer = 1 To values.GetUpperBound(0)
                Dim oCol As String = CStr(values.GetValue(i, 1))
                Dim oProp As String = CStr(values.GetValue(i, 2))
                Dim value As Object = values.GetValue(i, 3)

                Dim typeAsString As String = "String"

                If oCol IsNot Nothing Then
                    ' "&" must be replaced first. Otherwise the entities added below would be
                    ' escaped again, and "<" would become "&#38;#60;" instead of "&#60;".
                    oCol = oCol.Replace("&", "&#38;")
                    oCol = oCol.Replace("""", "&#34;")
                    oCol = oCol.Replace("'", "&#39;")
                    oCol = oCol.Replace("<", "&#60;")
                    oCol = oCol.Replace(">", "&#62;")
                End If

                If oProp IsNot Nothing Then
                    oProp = oProp.Replace("&", "&#38;")
                    oProp = oProp.Replace("""", "&#34;")
                    oProp = oProp.Replace("'", "&#39;")
                    oProp = oProp.Replace("<", "&#60;")
                    oProp = oProp.Replace(">", "&#62;")
                End If

                If value IsNot Nothing Then
                    ' GetType.ToString gives e.g. "System.Double", which becomes "Double". A row
                    ' with a Nothing value keeps type "String", and AppendFormat writes an empty
                    ' value for it.
                    typeAsString = value.GetType.ToString.Replace("System.", "")
                    Select Case typeAsString
                        Case "String"
                            value = CStr(value).Replace("&", "&#38;")
                            value = CStr(value).Replace("""", "&#34;")
                            value = CStr(value).Replace("'", "&#39;")
                            value = CStr(value).Replace("<", "&#60;")
                            value = CStr(value).Replace(">", "&#62;")
                        Case "Double"
                            ' Invariant formatting keeps "." as the decimal separator, so 1234.5
                            ' is written as "1234.5" on any locale, matching Double.Parse in
                            ' SaveFormatXML.
                            value = CDbl(value).ToString(CultureInfo.InvariantCulture)
                        Case "Boolean"
                            ' Gives "True" or "False", which CBool reads back in SaveFormatXML.
                            value = CBool(value).ToString(CultureInfo.InvariantCulture)
                        Case "DateTime"
                            value = CDate(value).ToString(CultureInfo.InvariantCulture)
                        Case Else
                            ' invalidList records reported type names, so each unknown type shows
                            ' one message per call rather than one per row.
                            If invalidList.IndexOf(typeAsString, StringComparison.OrdinalIgnoreCase) < 0 Then
                                invalidList &= " " & typeAsString
                                MsgBox(LocalizationManager.GetString("Unknown valueType: {0}", typeAsString), _
                                       MsgBoxStyle.Exclamation, "SaveToDB LoadFormatXML")
                            End If
                            Continue For
                    End Select
                End If

                ' Names and values are escaped above, so the double-quoted attributes stay well
                ' formed; lines are joined with CRLF.
                strBuilder.AppendFormat(CultureInfo.InvariantCulture, _
                                        "<column name=""{0}"" property=""{1}"" value=""{2}"" type=""{3}"" />{4}", _
                                        oCol, oProp, value, typeAsString, vbCrLf)
            Next
        End If

        Return strBuilder.ToString()
    End Function

    ''' <summary>
    ''' Reverse of LoadFormatXML: reads each child's name, property, type and value attributes,
    ''' converts the value by type and passes it to Store.AddSaveValue, then saves the array for the
    ''' set.
    ''' </summary>
    Friend Shared Sub SaveFormatXML(wb As Excel.Workbook, _
                                    dataSheetName As String, _
                                    setName As String, _
                                    root As XmlNode)
        Dim childCount As Integer = root.ChildNodes.Count
        ' An empty root returns before ResetSaveArray, so neither the save array nor the stored
        ' data is touched.
        If childCount = 0 Then Exit Sub

        ' The array is sized to the child count before any values are added; children skipped for
        ' an unknown type still count toward that size.
        Store.ResetSaveArray(childCount)

        Dim invalidList As String = String.Empty

        For i As Integer = 0 To childCount - 1
            Dim xNode As XmlNode = root.ChildNodes.Item(i)
            Dim oCol As String = xNode.Attributes.ItemOf("name").Value
            Dim oProp As String = xNode.Attributes.ItemOf("property").Value
            Dim typeAsString As String = xNode.Attributes.ItemOf("type").Value
            Dim value As Object = xNode.Attributes.ItemOf("value").Value

            ' Stripping "System." accepts both "Double" and "System.Double". The unknown-type
            ' message uses the name as written.
            Select Case typeAsString.Replace("System.", "")
                Case "String"
                Case "Double"
                    value = Double.Parse(CStr(value), CultureInfo.InvariantCulture)
                Case "Boolean"
                    value = CBool(CStr(value))
                Case "DateTime"
                    ' Invariant culture and no styles, matching the DateTime text LoadFormatXML
                    ' writes.
                    value = DateTime.Parse(CStr(value), CultureInfo.InvariantCulture, DateTimeStyles.None)
                Case Else
                    If invalidList.IndexOf(typeAsString, StringComparison.OrdinalIgnoreCase) < 0 Then
                        invalidList &= " " & typeAsString
                        MsgBox(LocalizationManager.GetString("Unknown valueType: {0}", typeAsString), _
                               MsgBoxStyle.Exclamation, "SaveToDB SaveFormatXML")
                    End If
                    Continue For
            End Select

            Store.AddSaveValue(oCol, oProp, value)
        Next

        ' Runs once, after every child has been added.
        Store.SaveSaveArray(wb, setName, dataSheetName)
    End Sub

    ''' <summary>
    ''' Clears the Store cache and loadedColumns, then fills both from the child elements of root.
    ''' Unlike SaveFormatXML, only String, Double and Boolean are handled; a DateTime child takes
    ''' the unknown-type branch and is skipped.
    ''' </summary>
    Private Shared Sub LoadPropertiesCacheFromXml(root As XmlNode, _
                                                  loadedColumns As List(Of String))
        ' The cache and the list are cleared before the empty-root check, so an empty root leaves
        ' both empty.
        Store.ResetPropertiesCache()
        loadedColumns.Clear()
        Dim loadedColumn As String = String.Empty

        Dim childCount As Integer = root.ChildNodes.Count
        If childCount = 0 Then Exit Sub

        Dim invalidList As String = String.Empty

        For i As Integer = 0 To childCount - 1
            Dim xNode As XmlNode = root.ChildNodes.Item(i)
            Dim oCol As String = xNode.Attributes.ItemOf("name").Value
            Dim oProp As String = xNode.Attributes.ItemOf("property").Value
            Dim typeAsString As String = xNode.Attributes.ItemOf("type").Value
            Dim value As Object

            Select Case typeAsString.Replace("System.", "")
                Case "String"
                    value = xNode.Attributes.ItemOf("value").Value
                Case "Double"
                    value = Double.Parse(xNode.Attributes.ItemOf("value").Value, CultureInfo.InvariantCulture)
                Case "Boolean"
                    value = CBool(xNode.Attributes.ItemOf("value").Value)
                Case Else
                    If invalidList.IndexOf(typeAsString, StringComparison.OrdinalIgnoreCase) < 0 Then
                        invalidList &= " " & typeAsString
                        MsgBox(LocalizationManager.GetString("Unknown valueType: {0}", typeAsString), _
                               MsgBoxStyle.Exclamation, "SaveToDB LoadFromXML")
                    End If
                    Continue For
            End Select

            ' Builds the same key LoadFormulasOnly looks up; e.g. column "Price" with property
            ' "WrapText" is stored as "Price_WrapText".
            Store.AddCachedProperty(oCol & "_" & oProp, value)

            ' loadedColumns keeps each non-empty column name once, in order of first appearance.
            ' Comparing with the previous row skips the list search for consecutive rows of the
            ' same column. Example: rows Price, Price, Qty give ["Price", "Qty"].
            If Not String.Equals(loadedColumn, oCol, StringComparison.OrdinalIgnoreCase) Then
                loadedColumn = oCol
                If Not String.IsNullOrEmpty(loadedColumn) AndAlso Not loadedColumns.Contains(loadedColumn) Then
                    loadedColumns.Add(loadedColumn)
                End If
            End If

            xNode = Nothing
        Next
    End Sub

    ''' <summary>
    ''' Static lists of Excel property names, grouped by the object kind they belong to; the private
    ''' constructor means the class is used only through its shared fields.
    ''' </summary>
    Friend NotInheritable Class Properties
        Private Sub New()
        End Sub

        Friend Shared PivotTableBase() As String = _
            {"GrandTotalName", _
             "ColumnGrand", _
             "DisplayFieldCaptions", _
             "DisplayImmediateItems", _
             "DisplayNullString", _
             "EnableDataValueEditing", _
             "EnableDrilldown", _
             "EnableFieldDialog", _
             "EnableFieldList", _
             "EnableWizard", _
             "EnableWriteback", _
             "ErrorString", _
             "HasAutoFormat", _
             "NullString", _
             "ShowTableStyleColumnHeaders", _
             "ShowTableStyleColumnStripes", _
             "ShowTableStyleLastColumn", _
             "ShowTableStyleRowHeaders", _
             "ShowTableStyleRowStripes", _
             "ShowValuesRow", _
             "SmallGrid", _
             "SortUsingCustomLists", _
             "SubtotalHiddenPageItems", _
             "TotalsAnnotation", _
             "VisualTotals", _
             "VisualTotalsForSets"}

        Friend Shared PivotTable() As String = _
            {"FieldListSortAscending"}

        Friend Shared PivotTableOLAP() As String = _
            {"DisplayEmptyColumn", _
             "DisplayEmptyRow", _
             "ViewCalculatedMembers"}

        Friend Shared PivotFieldAxisBase() As String = _
            {"SourceName", _
             "Name", _
             "Caption", _
             "DataType", _
             "Orientation", _
             "Position", _
             "EnableItemSelection", _
             "Subtotals", _
             "SubtotalName", _
             "RepeatLabels"}

        Friend Shared CubeFieldAxis() As String = _
            {"Name", _
             "Caption", _
             "AllItemsVisible", _
             "IncludeNewItemsInFilter"}

        Friend Shared PivotFieldAxis() As String = _
            {"AllItemsVisible", _
             "IncludeNewItemsInFilter"}

        Friend Shared PivotFieldRow() As String = _
            {"LayoutBlankLine", _
             "LayoutCompactRow", _
             "LayoutForm", _
             "LayoutPageBreak", _
             "LayoutSubtotalLocation"}

        Friend Shared PivotFieldPageBase() As String = _
            {"SourceName", _
             "Name", _
             "Caption", _
             "Orientation", _
             "EnableItemSelection"}

        Friend Shared CubeFieldPage() As String = _
            {"Name", _
             "Caption", _
             "Position", _
             "EnableMultiplePageItems", _
             "AllItemsVisible", _
             "IncludeNewItemsInFilter"}

        Friend Shared PivotFieldPage() As String = _
            {"Position", _
             "EnableMultiplePageItems", _
             "AllItemsVisible", _
             "IncludeNewItemsInFilter"}

        Friend Shared PivotFieldDataBase() As String = _
            {"SourceName", _
             "Name", _
             "Caption", _
             "Orientation", _
             "Position", _
             "DataType", _
             "NumberFormat"}

        ''' <summary>
        ''' Empty array, so iterating it yields no property names.
        ''' </summary>
        Friend Shared CubeFieldData() As String = {}

        Friend Shared PivotFieldData() As String = _
            {"Function"}

        Friend Shared PivotFieldDrag() As String = _
            {"DragToColumn", _
             "DragToRow", _
             "DragToPage", _
             "DragToData"}

        Friend Shared PivotFieldAuto() As String = _
            {"AutoSortCustomSubtotal", _
             "AutoSortField", _
             "AutoSortOrder", _
             "AutoSortPivotLine", _
             "AutoShowCount", _
             "AutoShowField", _
             "AutoShowType"}

        Friend Shared PivotFieldColumnRange() As String = _
            {"HorizontalAlignment"}

        Friend Shared PivotFieldRowRange() As String = _
            {"ColumnWidth"}

        Friend Shared PivotFieldDataRange() As String = _
            {"ColumnWidth"}

        ''' <summary>
        ''' The properties of a table column that can be stored per column; WrapText is among the
        ''' keys LoadFormulasOnly reads.
        ''' </summary>
        Friend Shared ColumnProperties() As String = _
            {"ColumnWidth", _
             "NumberFormat", _
             "HorizontalAlignment", _
             "VerticalAlignment", _
             "WrapText"}

        Friend Shared ColorProperties() As String = _
            {"ColorIndex", _
             "Color", _
             "ThemeColor", _
             "TintAndShade"}

        Friend Shared PatternProperties() As String = _
            {"Pattern", _
             "PatternColorIndex", _
             "PatternColor", _
             "PatternThemeColor", _
             "PatternTintAndShade"}

        Friend Shared InteriorProperties() As String = _
            {"Gradient"}

        Friend Shared FontProperties() As String = _
            {"Name", _
             "Bold", _
             "Italic", _
             "Size", _
             "Strikethrough", _
             "Underline"}
    End Class

    ''' <summary>
    ''' Maps a ListObject to a string-to-string dictionary.
    ''' </summary>
    Public Delegate Function ColumnTranslationDelegate(lo As Excel.ListObject) As IDictionary(Of String, String)
End Class
End Namespace
