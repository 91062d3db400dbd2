' Saves and restores the formatting of Excel pivot tables and cell ranges through the shared
' Store. Each value is keyed by a column or field caption plus a property path such as "Font." or
' "_PivotItems(...).". The pivot loaders reapply page selections, item visibility and detail,
' label alignment, data column widths, format conditions and the grand total width. The paired
' Save/Load routines for color, pattern, font, interior and borders write only values that differ
' from the defaults, and read them back from the same keys. A save and its load must receive the
' same columnName and propParent, or the keys will not match.
Option Strict On
Option Explicit On

Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Text
Imports System.Windows.Forms

Imports Microsoft.Office.Interop.Excel

Imports Galtario.Data.ADOX
Imports Galtario.Data.ADODB
Imports Galtario.Data.MSOLAP
Imports Galtario.Utility

Namespace Galtario.ExcelFormats
    Partial Friend NotInheritable Class ExcelTableFormat
#Region "Pivot Table Alignment"
        ''' <summary>
        ''' Rebuilds filter and drill-down state for a row, column or page field from keys built on
        ''' the field caption, such as "&lt;Caption&gt;_AllItemsVisible". Fields with any other
        ''' orientation, such as data or hidden fields, are left unchanged.
        ''' </summary>
        Private Shared Sub LoadNonOlapPivotItems(pf As PivotField)
            Dim mfo = pf.Orientation
            Select Case mfo
                Case XlPivotFieldOrientation.xlRowField,
                XlPivotFieldOrientation.xlColumnField, XlPivotFieldOrientation.xlPageField
                    ' Page fields get extra handling: a stored single-selection state restores
                    ' CurrentPage, and per-item ShowDetail is never touched for them.
                    Dim purePage = (mfo = XlPivotFieldOrientation.xlPageField)
                    Dim fieldName = pf.Caption
                    If purePage Then
                        Dim multip = Store.GetProperty(fieldName & "_EnableMultiplePageItems")
                        If Not multip Is Nothing Then
                            pf.EnableMultiplePageItems = CBool(multip)
                            If Not CBool(multip) Then
                                Dim currentPage = Store.GetProperty(fieldName & "_CurrentPage")
                                If Not currentPage Is Nothing Then
                                    ' A COMException while setting CurrentPage is swallowed. The
                                    ' field keeps whatever page it had, and execution reaches the
                                    ' multiple-items check below.
                                    Try
                                        pf.CurrentPage = currentPage
                                    Catch ex As COMException
                                        'ignore
                                    End Try
                                End If
                            End If
                        End If
                        ' This check reads the live property, not the stored key. A page field
                        ' that still allows only one item stops here even when no
                        ' EnableMultiplePageItems key was saved.
                        If Not pf.EnableMultiplePageItems Then Exit Sub
                    End If
                    ' When no AllItemsVisible key exists, nothing below runs. When it is True,
                    ' visibility is left alone and only ShowDetail is restored.
                    Dim iav = Store.GetProperty(fieldName & "_AllItemsVisible")
                    If iav IsNot Nothing Then
                        If Not CBool(iav) Then
                            Dim incnew = Store.GetProperty(fieldName & "_IncludeNewItemsInFilter")
                            If incnew IsNot Nothing Then
                                ' IncludeNewItemsInFilter is applied first, and its stored value
                                ' also decides which per-item key drives visibility in the loop
                                ' below.
                                pf.IncludeNewItemsInFilter = CBool(incnew)
                                Dim items = CType(pf.PivotItems(), PivotItems)
                                For i = 1 To items.Count
                                    Dim pi = CType(items.Item(i), PivotItem)
                                    ' Builds the per-item key suffix. For example, item
                                    ' SourceNameStandard North on field Region gives keys such as
                                    ' Region_PivotItems("North").Hidden.
                                    Dim suf = String.Format(CultureInfo.InvariantCulture, "_PivotItems(""{0}"").", pi.SourceNameStandard)
                                    ' For row and column fields, ShowDetail is collapsed only when
                                    ' the stored value is False. A missing key expands the item,
                                    ' so detail defaults to shown.
                                    If Not purePage Then
                                        Dim showDetail = Store.GetProperty(fieldName & suf & "ShowDetail")
                                        If (showDetail IsNot Nothing) AndAlso Not CBool(showDetail) Then
                                            pi.ShowDetail = False
                                        ElseIf Not pi.ShowDetail Then
                                            pi.ShowDetail = True
                                        End If
                                    End If
                                    Dim visible As Boolean = True
                                    ' With new items included, the store lists hidden items, so an
                                    ' item with no Hidden key stays visible. Otherwise the store
                                    ' lists visible items, so an item with no Visible key is
                                    ' hidden. For example, if only "North" has Visible=True, every
                                    ' other item is hidden.
                                    If CBool(incnew) Then
                                        Dim hidden = Store.GetProperty(fieldName & suf & "Hidden")
                                        visible = ((hidden Is Nothing) OrElse False.Equals(hidden))
                                    Else
                                        Dim visFound = Store.GetProperty(fieldName & suf & "Visible")
                                        visible = (visFound IsNot Nothing) AndAlso True.Equals(visFound)
                                    End If
                                    ' The property is assigned only when it differs, so items
                                    ' already in the wanted state are not written to.
                                    If pi.Visible <> visible Then
                                        pi.Visible = visible
                                    End If
                                Next
                            End If
                        Else
                            ' Every item is meant to be visible here, so only the detail state of
                            ' row and column field items is restored.
                            If Not purePage Then
                                Dim items = CType(pf.PivotItems(), PivotItems)
                                For Each pi As PivotItem In items
                                    Dim suf = String.Format(CultureInfo.InvariantCulture, "_PivotItems(""{0}"").", pi.SourceNameStandard)
                                    Dim showDetail = Store.GetProperty(fieldName & suf & "ShowDetail")
                                    If (showDetail IsNot Nothing) AndAlso Not CBool(showDetail) Then
                                        pi.ShowDetail = False
                                    ElseIf Not pi.ShowDetail Then
                                        pi.ShowDetail = True
                                    End If
                                Next
                            End If
                        End If
                    End If
            End Select
        End Sub
        ''' <summary>
        ''' Restores label and data-area layout of a pivot table: column-field label alignment,
        ''' data-field alignment and widths, stored format conditions, and the grand total column
        ''' width.
        ''' </summary>
        Private Shared Sub LoadPivotAlignments(pt As PivotTable)
            For Each hfi As PivotField In CType(pt.VisibleFields(), PivotFields)
                ' Only column fields have their LabelRange HorizontalAlignment reloaded, from the
                ' key "<Caption>_HorizontalAlignment".
                If hfi.Orientation = XlPivotFieldOrientation.xlColumnField Then
                    Dim fieldName As String = hfi.Caption
                    Store.LoadObjectProperties(hfi.LabelRange, fieldName, "_", {"HorizontalAlignment"})
                End If
            Next
            ' fs and cols are created once and passed to every LoadFormatCondition call across all
            ' data fields. cols is inspected after the loop.
            Dim fs As StringBuilder = New StringBuilder()
            Dim cols As Worksheet = Nothing
            Dim dataFields = CType(pt.DataFields(), PivotFields)
            Dim dataFieldsCount As Integer = dataFields.Count()
            For Each dfo As PivotField In dataFields
                Dim fieldName As String = dfo.Caption
                ' Data field label alignment is reloaded only when the table has more than one
                ' data field. The DataRange column width is reloaded in every case.
                If dataFieldsCount > 1 Then Store.LoadObjectProperties(dfo.LabelRange, fieldName, "_", {"HorizontalAlignment"})
                Store.LoadObjectProperties(dfo.DataRange, fieldName, "_", {"ColumnWidth"})
                ' Format conditions are read as a consecutive series from 1, and the first index
                ' without a Type key ends the scan, with 1000 as a hard limit. For example, with
                ' keys for conditions 1 and 2, the third lookup returns Nothing and the loop
                ' exits.
                For i As Integer = 1 To 1000
                    Dim strFormatConditionIndex As String = String.Format(CultureInfo.InvariantCulture, "_FormatConditions({0}).", i)
                    Dim formatConditionTypeIndex As String = fieldName & strFormatConditionIndex
                    Dim formatConditionType = Store.GetProperty(formatConditionTypeIndex & "Type")
                    If formatConditionType Is Nothing Then Exit For
                    Dim targetRange = dfo.DataRange
                    LoadFormatCondition(formatConditionType, targetRange, fieldName, strFormatConditionIndex, cols, fs, Nothing, Nothing)
                Next i
            Next dfo
            Dim app As Microsoft.Office.Interop.Excel.Application = pt.Application
            Dim disp As Boolean = app.DisplayAlerts
            Dim ev As Boolean = app.EnableEvents
            ' If a worksheet ended up in cols, it is deleted with alerts and events switched off,
            ' so no confirmation prompt or event handlers run. Only settings that were on are
            ' switched off, and the Finally block turns them back on even if Delete throws.
            If cols IsNot Nothing Then
                If disp Then app.DisplayAlerts = False
                If ev Then app.EnableEvents = False
                Try
                    cols.Delete()
                Finally
                    If ev Then app.EnableEvents = ev
                    If disp Then app.DisplayAlerts = disp
                End Try
            End If
            ' Walks every cell of every column-axis line. Grand total cells get their whole column
            ' unhidden and receive the width stored under the field-independent key
            ' "_GrandTotal.Range.ColumnWidth".
            For Each plo As PivotLine In pt.PivotColumnAxis.PivotLines
                Dim cellsC As Integer = plo.PivotLineCells.Count()
                For i As Integer = 1 To cellsC
                    Dim cell = plo.PivotLineCells.Item(i)
                    Dim hri = cell.Range
                    Select Case cell.PivotCellType
                        'Uncolapse total column
                        Case XlPivotCellType.xlPivotCellGrandTotal
                            If CBool(hri.EntireColumn.Hidden) Then hri.EntireColumn.Hidden = False
                            Dim gtv = Store.GetProperty("_GrandTotal.Range.ColumnWidth")
                            If gtv IsNot Nothing Then hri.ColumnWidth = gtv
                    End Select
                Next i
            Next plo
        End Sub
#Enable Warning BC42016 ' Conversione da 'Object' a 'Double' implicito.
#Enable Warning BC42016 ' Conversione da 'Double' a 'Integer' implicito.
#End Region

#Region "Border and Font properties"
        ''' <summary>
        ''' Records the color of a Font, Interior or Border-like object through late-bound property
        ''' reads. A DBNull ColorIndex, as returned for mixed formatting, saves nothing. None or
        ''' Automatic is saved only when defaults are supplied. Any other index saves Color if it
        ''' differs from the default, and only then also saves ThemeColor and TintAndShade together,
        ''' unconditionally.
        ''' </summary>
        Private Shared Sub SaveColorProperties(obj As Object, columnName As String, propParent As String, defaultValues As IDictionary(Of String, Object))
            If obj Is Nothing Then Exit Sub
            Dim colorIndex = CallByName(obj, "ColorIndex", CallType.Get)
            If Not IsDBNull(colorIndex) Then
                If (CInt(colorIndex) = XlColorIndex.xlColorIndexNone) OrElse (CInt(colorIndex) = XlColorIndex.xlColorIndexAutomatic) Then
                    If defaultValues IsNot Nothing Then
                        Store.AddNonDefaultSaveValue(columnName, propParent & "ColorIndex", colorIndex, defaultValues)
                    End If
                Else
                    Dim colorr As Object = CallByName(obj, "Color", CallType.Get)
                    If Not IsDBNull(colorr) Then
                        If Store.AddNonDefaultSaveValue(columnName, propParent & "Color", colorr, defaultValues) Then
                            Dim tintAndShade As Object = CallByName(obj, "TintAndShade", CallType.Get)
                            If Not IsDBNull(tintAndShade) AndAlso (tintAndShade IsNot Nothing) Then
                                Dim themeColor As Object = CallByName(obj, "ThemeColor", CallType.Get)
                                If Not IsDBNull(themeColor) AndAlso (themeColor IsNot Nothing) Then
                                    Store.AddSaveValue(columnName, propParent & "ThemeColor", themeColor)
                                    Store.AddSaveValue(columnName, propParent & "TintAndShade", tintAndShade)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End Sub
        ''' <summary>
        ''' Restores color in order of precedence. A stored None/Automatic ColorIndex wins outright.
        ''' Next comes ThemeColor with its optional TintAndShade, and last a plain Color. Each stage
        ''' exits early so that a later stage cannot overwrite an earlier one.
        ''' </summary>
        Private Shared Sub LoadColorProperties(obj As Object, columnName As String, propParent As String)
            If obj Is Nothing Then Exit Sub
            Dim colorIndex = Store.GetProperty(columnName & propParent & "ColorIndex")
            If colorIndex IsNot Nothing Then
                If colorIndex.Equals(XlColorIndex.xlColorIndexNone) OrElse colorIndex.Equals(XlColorIndex.xlColorIndexAutomatic) Then
                    Store.SetObjectProperty(obj, "ColorIndex", colorIndex)
                    Exit Sub
                End If
            End If
            Dim themeColor = Store.GetProperty(columnName & propParent & "ThemeColor")
            Dim tintAndShade = Store.GetProperty(columnName & propParent & "TintAndShade")
            If themeColor IsNot Nothing Then
                ' A theme color is skipped only when both ThemeColor and TintAndShade are stored
                ' as zero. In that case the plain Color is used instead. ThemeColor 0 with no
                ' stored tint is still applied.
                If (CDbl(themeColor) <> 0) OrElse (tintAndShade Is Nothing) OrElse (CDbl(tintAndShade) <> 0) Then
                    Store.SetObjectProperty(obj, "ThemeColor", themeColor)
                    If tintAndShade IsNot Nothing Then
                        Store.SetObjectProperty(obj, "TintAndShade", tintAndShade)
                    End If
                    Exit Sub
                End If
            End If
            ' The colorIndex variable is reused here to hold the stored RGB Color value.
            colorIndex = Store.GetProperty(columnName & propParent & "Color")
            If colorIndex IsNot Nothing Then
                Store.SetObjectProperty(obj, "Color", colorIndex)
            End If
        End Sub

        ''' <summary>
        ''' Saves interior pattern settings. A mixed (DBNull) or None pattern, or a mixed pattern
        ''' color index, saves nothing at all, including the Pattern key itself. Otherwise Pattern
        ''' is saved before the color, under the same rules as SaveColorProperties.
        ''' </summary>
        Private Shared Sub SavePatternColorProperties(obj As Object, columnName As String, propParent As String, defaultValues As IDictionary(Of String, Object))
            Dim pattern As Object = CallByName(obj, "Pattern", CallType.Get)
            If IsDBNull(pattern) Then Exit Sub
            If CInt(pattern) = XlPattern.xlPatternNone Then Exit Sub
            Dim colorIndex = CallByName(obj, "PatternColorIndex", CallType.Get)
            If IsDBNull(colorIndex) Then Exit Sub
            Store.AddNonDefaultSaveValue(columnName, propParent & "Pattern", pattern, defaultValues)
            If (CInt(colorIndex) = XlColorIndex.xlColorIndexNone) OrElse (CInt(colorIndex) = XlColorIndex.xlColorIndexAutomatic) Then
                If defaultValues IsNot Nothing Then
                    Store.AddNonDefaultSaveValue(columnName, propParent & "PatternColorIndex", colorIndex, defaultValues)
                End If
            Else
                Dim colorr As Object = CallByName(obj, "PatternColor", CallType.Get)
                If Not IsDBNull(colorr) Then
                    If Store.AddNonDefaultSaveValue(columnName, propParent & "PatternColor", colorr, defaultValues) Then
                        Dim tintAndShade As Object = CallByName(obj, "PatternTintAndShade", CallType.Get)
                        If Not IsDBNull(tintAndShade) Then
                            Dim themeColor As Object = CallByName(obj, "PatternThemeColor", CallType.Get)
                            If Not IsDBNull(themeColor) AndAlso (themeColor IsNot Nothing) Then
                                Store.AddSaveValue(columnName, propParent & "PatternThemeColor", themeColor)
                                Store.AddSaveValue(columnName, propParent & "PatternTintAndShade", tintAndShade)
                            End If
                        End If
                    End If
                End If
            End If
        End Sub
        ''' <summary>
        ''' Nothing is restored unless a stored Pattern other than None exists. Precedence is then
        ''' PatternColorIndex None/Automatic, PatternThemeColor with its tint, and finally
        ''' PatternColor. Unlike LoadColorProperties, a stored theme color is applied even when it
        ''' is zero.
        ''' </summary>
        Private Shared Sub LoadPatternColorProperties(obj As Object, columnName As String, propParent As String)
            Dim pattern As Object = Store.GetProperty(columnName & propParent & "Pattern")
            If pattern Is Nothing OrElse XlPattern.xlPatternNone.Equals(pattern) Then Exit Sub
            Dim colorIndex = Store.GetProperty(columnName & propParent & "PatternColorIndex")
            If colorIndex IsNot Nothing AndAlso (colorIndex.Equals(XlColorIndex.xlColorIndexNone) OrElse colorIndex.Equals(XlColorIndex.xlColorIndexAutomatic)) Then
                Store.SetObjectProperty(obj, "PatternColorIndex", colorIndex)
                Exit Sub
            End If
            Dim themeColor = Store.GetProperty(columnName & propParent & "PatternThemeColor")
            If themeColor IsNot Nothing Then
                Store.SetObjectProperty(obj, "PatternThemeColor", themeColor)
                Dim tintAndShade = Store.GetProperty(columnName & propParent & "PatternTintAndShade")
                If tintAndShade IsNot Nothing Then
                    Store.SetObjectProperty(obj, "PatternTintAndShade", tintAndShade)
                End If
                Exit Sub
            End If
            colorIndex = Store.GetProperty(columnName & propParent & "PatternColor")
            If colorIndex IsNot Nothing Then
                Store.SetObjectProperty(obj, "PatternColor", colorIndex)
            End If
        End Sub
#End Region

#Region "Interio properties"
        ''' <summary>
        ''' Color, then pattern, then the InteriorProperties list all use the same propParent
        ''' prefix. LoadInteriorProperties reads them back in that same order.
        ''' </summary>
        Private Shared Sub SaveInteriorProperties(obj As Object, columnName As String, propParent As String, defaultValues As IDictionary(Of String, Object))
            SaveColorProperties(obj, columnName, propParent, defaultValues)
            SavePatternColorProperties(obj, columnName, propParent, defaultValues)
            Store.SaveObjectProperties(obj, columnName, propParent, ExcelTableFormat.Properties.InteriorProperties, defaultValues)
        End Sub
        Private Shared Sub LoadInteriorProperties(obj As Object, columnName As String, propParent As String)
            LoadColorProperties(obj, columnName, propParent)
            LoadPatternColorProperties(obj, columnName, propParent)
            Store.LoadObjectProperties(obj, columnName, propParent, ExcelTableFormat.Properties.InteriorProperties)
        End Sub
#End Region

#Region "Font properties"
        ''' <summary>
        ''' Non-color font properties from FontProperties are saved first, then the font color.
        ''' LoadFontProperties restores them in the same order.
        ''' </summary>
        Private Shared Sub SaveFontProperties(obj As Object, columnName As String, propParent As String, defaultValues As IDictionary(Of String, Object))
            If obj Is Nothing Then Exit Sub
            Store.SaveObjectProperties(obj, columnName, propParent, Properties.FontProperties, defaultValues)
            SaveColorProperties(obj, columnName, propParent, defaultValues)
        End Sub
        Private Shared Sub LoadFontProperties(obj As Object, columnName As String, propParent As String)
            If obj Is Nothing Then Exit Sub
            Store.LoadObjectProperties(obj, columnName, propParent, ExcelTableFormat.Properties.FontProperties)
            LoadColorProperties(obj, columnName, propParent)
        End Sub
#End Region

#Region "Border Properties"
        ''' <summary>
        ''' A border is saved only when it has a color index other than None and a definite
        ''' LineStyle other than None. LineStyle is written even if it equals a default.
        ''' SaveColorProperties receives Nothing for the defaults, so only explicit colors are
        ''' recorded for borders, never a None/Automatic index.
        ''' </summary>
        Private Shared Sub SaveBorderProperties(obj As Object, columnName As String, propParent As String)
            If obj Is Nothing Then Exit Sub
            Dim colorIndex As Object = CallByName(obj, "ColorIndex", CallType.Get)
            If colorIndex Is Nothing Then Exit Sub
            If CInt(colorIndex).Equals(XlColorIndex.xlColorIndexNone) Then Exit Sub
            Dim lineStyle As Object = CallByName(obj, "LineStyle", CallType.Get)
            If IsDBNull(lineStyle) OrElse (CInt(lineStyle) = XlLineStyle.xlLineStyleNone) Then Exit Sub
            Store.AddSaveValue(columnName, propParent & "LineStyle", lineStyle)
            Store.SaveObjectProperties(obj, columnName, propParent, {"Weight"})
            SaveColorProperties(obj, columnName, propParent, Nothing)
        End Sub
        ''' <summary>
        ''' The stored LineStyle, held here in a variable named colorIndex, gates the whole restore.
        ''' When it is missing or None, the border's Weight and color are left untouched.
        ''' </summary>
        Private Shared Sub LoadBorderProperties(obj As Object, columnName As String, propParent As String)
            If obj Is Nothing Then Exit Sub
            Dim colorIndex = Store.GetProperty(columnName & propParent & "LineStyle")
            If colorIndex Is Nothing OrElse colorIndex.Equals(XlLineStyle.xlLineStyleNone) Then Exit Sub
            Store.SetObjectProperty(obj, "LineStyle", colorIndex)
            Store.LoadObjectProperties(obj, columnName, propParent, {"Weight"})
            LoadColorProperties(obj, columnName, propParent)
        End Sub
#End Region

        ''' <summary>
        ''' Fills defaultValues from a reference cell, using the same key shapes the Save methods
        ''' use: no prefix, "Font." and "Interior.". Later saves can then skip values equal to these
        ''' defaults.
        ''' </summary>
        Private Shared Sub LoadRangeDefaultProperties(cell As Range, defaultValues As IDictionary(Of String, Object))
            Store.LoadObjectPropertiesDefault(cell, "", ExcelTableFormat.Properties.ColumnProperties, defaultValues)
            ' WrapText is dropped right after being read, so no default exists for it when column
            ' properties are compared later.
            defaultValues.Remove(NameOf(cell.WrapText))
            Dim font = CType(CallByName(cell, "Font", CallType.Get), Microsoft.Office.Interop.Excel.Font)
            Store.LoadObjectPropertiesDefault(font, "Font.", ExcelTableFormat.Properties.FontProperties, defaultValues)
            Store.LoadObjectPropertiesDefault(font, "Font.", ExcelTableFormat.Properties.ColorProperties, defaultValues)
            Dim interior = CType(CallByName(cell, "Interior", CallType.Get), Interior)
            ' A missing Interior stops loading only the interior defaults; the font defaults are
            ' already stored.
            If interior Is Nothing Then Exit Sub
            Store.LoadObjectPropertiesDefault(interior, "Interior.", ExcelTableFormat.Properties.InteriorProperties, defaultValues)
            Store.LoadObjectPropertiesDefault(interior, "Interior.", ExcelTableFormat.Properties.ColorProperties, defaultValues)
            Store.LoadObjectPropertiesDefault(interior, "Interior.", ExcelTableFormat.Properties.PatternProperties, defaultValues)
        End Sub
        ''' <summary>
        ''' Captures a column's formatting from its first cell, comparing each value against
        ''' defaults captured by LoadRangeDefaultProperties. Column, font and interior properties
        ''' use the "", "Font." and "Interior." prefixes. Each border index in ColumnBorders is
        ''' saved under "Border&lt;index&gt;.", formatted with the invariant culture, and border
        ''' values are not compared with defaults.
        ''' </summary>
        Private Shared Sub SaveColumnRangeProperties(firstCell As Range, columnName As String, defaultValues As IDictionary(Of String, Object))
            Store.SaveObjectProperties(firstCell, columnName, "", ExcelTableFormat.Properties.ColumnProperties, defaultValues)
            SaveFontProperties(CType(CallByName(firstCell, "Font", CallType.Get), Microsoft.Office.Interop.Excel.Font), columnName, "Font.", defaultValues)
            SaveInteriorProperties(CType(CallByName(firstCell, "Interior", CallType.Get), Interior), columnName, "Interior.", defaultValues)
            For Each index In ColumnBorders
                Dim b = firstCell.Borders(index)
                Dim propParent = String.Format(CultureInfo.InvariantCulture, "Border{0}.", index)
                SaveBorderProperties(b, columnName, propParent)
            Next
        End Sub
    End Class
End Namespace
