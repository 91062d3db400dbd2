' Saves an Excel table's formatting (hidden columns, formulas, column range properties,
' validation, conditional formats, filters, sort, totals, window and page setup) to a named store
' in the workbook, and reapplies it later. SaveFormat collects values with AddSaveValue, keyed by
' column header and property, and writes them once with SaveSaveArray. LoadFormat fills a property
' cache from the workbook or from an XML node and reads it back through GetProperty using
' "<header>_<property>" keys; table-level entries use an empty header, giving keys like
' "_PageSetup.Zoom". Both entry points switch the table's sheet active with events suppressed and
' reactivate the previous sheet at the end. When isTableViewsFormat is set, only hidden columns,
' filters, sort and totals are handled.
Imports System.Globalization
Imports System.Xml
Imports Galtario.ExcelFormats.Store

Imports xl = Microsoft.Office.Interop.Excel


Namespace Galtario.ExcelFormats
Partial Friend NotInheritable Class ExcelTableFormat

#Region "PageSetup"

    ''' <summary>
    ''' Builds a dictionary from the data sheet's page setup, keyed "PageSetup.&lt;property&gt;",
    ''' and passes it to both SaveObjectProperties calls alongside the table sheet's own page setup.
    ''' Orientation and Zoom are removed from it, so those two are not compared against the data
    ''' sheet's values.
    ''' </summary>
    Private Shared Sub SavePageSetupProperties(ByVal pageSetup As xl.PageSetup, _
            ByVal defaultPageSetup As xl.PageSetup)
        Dim prevPageSetupDict As New Dictionary(Of String, Object)
        LoadObjectPropertiesDefault(defaultPageSetup, "PageSetup.", _
            PageSetupManualProperties, prevPageSetupDict)
        LoadObjectPropertiesDefault(defaultPageSetup, "PageSetup.", _
            PageSetupProperties, prevPageSetupDict)

        prevPageSetupDict.Remove("PageSetup.Orientation")
        prevPageSetupDict.Remove("PageSetup.Zoom")


        With pageSetup
            ' Zoom is False when fit-to-pages is active, and CDbl(False) is 0. With a positive
            ' zoom, the fit values are copied from this same page setup, so they match the current
            ' values. With zoom off they are removed, so the fit values are only distinct in the
            ' case that LoadPageSetupProperties restores.
            If CDbl(.Zoom) > 0 Then
                prevPageSetupDict("PageSetup.FitToPagesWide") = .FitToPagesWide
                prevPageSetupDict("PageSetup.FitToPagesTall") = .FitToPagesTall
            Else
                prevPageSetupDict.Remove("PageSetup.FitToPagesWide")
                prevPageSetupDict.Remove("PageSetup.FitToPagesTall")
            End If
        End With

        SaveObjectProperties(pageSetup, "", "PageSetup.", PageSetupManualProperties, _
            prevPageSetupDict)
        SaveObjectProperties(pageSetup, "", "PageSetup.", PageSetupProperties, _
            prevPageSetupDict)
        ' Even-page and first-page header and footer objects are reached late-bound by name. Their
        ' Text values are stored under keys such as "PageSetup.EvenPage.<section>.Text". Missing
        ' objects are skipped.
        For Each partName In {"EvenPage", "FirstPage"}
            Dim page As xl.Page = CallByName(pageSetup, partName, CallType.Get)
            If page IsNot Nothing Then
                For Each secName In HeaderFooterProperties
                    Dim headerFooter As xl.HeaderFooter = CallByName(page, secName, CallType.Get)
                    If headerFooter IsNot Nothing Then
                        SaveObjectProperty(headerFooter, "", _
                            "PageSetup." & partName & "." & secName & ".", "Text")
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reads the "_PageSetup." entries back onto the table's own worksheet page setup.
    ''' </summary>
    Private Shared Sub LoadPageSetupProperties(ByVal lo As xl.ListObject)
        Dim app As xl.Application = lo.Application
        Dim printComm As Boolean = True
        ' PrintCommunication is turned off so that the page-setup writes are batched. The Finally
        ' block restores the previous value even if a property assignment throws.
        If app.Version > "12.0" Then
            printComm = app.PrintCommunication
            app.PrintCommunication = False
        End If
        Try
            Dim sh As xl.Worksheet = lo.Parent
            Dim pageSetup As xl.PageSetup = sh.PageSetup
            LoadObjectProperties(pageSetup, "", "_PageSetup.", PageSetupProperties)
            ' Zoom is switched off only when no zoom was stored and at least one fit-to-pages
            ' value was. A missing fit value becomes 0.
            If GetProperty("_PageSetup.Zoom") Is Nothing AndAlso _
                    Not (GetProperty("_PageSetup.FitToPagesWide") Is Nothing And _
                         GetProperty("_PageSetup.FitToPagesTall") Is Nothing) Then
                pageSetup.Zoom = False
                pageSetup.FitToPagesWide = GetProperty("_PageSetup.FitToPagesWide", 0)
                pageSetup.FitToPagesTall = GetProperty("_PageSetup.FitToPagesTall", 0)
            End If

            ' Header and footer texts are written only for page parts that exist and sections that
            ' have a stored value.
            For Each partName In {"EvenPage", "FirstPage"}
                Dim page As xl.Page = CallByName(pageSetup, partName, CallType.Get)
                If page IsNot Nothing Then
                    For Each secName In HeaderFooterProperties
                        Dim vv As Object = GetProperty("_PageSetup." & partName & "." & _
                            secName & ".Text")
                        If vv IsNot Nothing Then
                            SetObjectProperty(page, secName & ".Text", vv)
                        End If
                    Next
                End If
            Next
        Finally
            If app.Version > "12.0" Then
                app.PrintCommunication = printComm
            End If
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' No instances are created; every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Because of the Conditional attribute, release builds drop the call, so the flag stays False.
    ''' In debug builds, a configured BooleanSwitch can turn SaveFormat off.
    ''' </summary>
    <Conditional("DEBUG")> _
    Private Shared Sub CheckDisableTableFormat(ByRef disableTableFormat As Boolean)
        If New BooleanSwitch("DisableTableFormat", "Disable table format functionality").Enabled Then
            disableTableFormat = True
        End If
    End Sub

    Friend Shared Sub ClearFormat(ByVal wb As xl.Workbook, ByVal setName As String, _
            ByVal dataSheetName As String)
        Store.ClearFormat(wb, setName, dataSheetName)
    End Sub

    Friend Shared Function HasFormat(ByVal wb As xl.Workbook, ByVal setName As String, _
            ByVal dataSheetName As String) As Boolean
        Return Store.HasFormat(wb, setName, dataSheetName)
    End Function

    ''' <summary>
    ''' Fills loadedColumns and formulaColumns from the stored cache for the given set without
    ''' touching any table.
    ''' </summary>
    Friend Shared Sub GetFormatColumns(ByVal wb As xl.Workbook, ByVal setName As String, _
            ByVal dataSheetName As String, ByVal loadedColumns As IList(Of String), _
            ByVal formulaColumns As ISet(Of String))
        LoadPropertiesCacheColumns(wb, setName, dataSheetName, loadedColumns, formulaColumns)
    End Sub

    Friend Shared Property ColumnTranslationFunction() As ColumnTranslationDelegate
        Get
            Return _ColumnTranslationFunction
        End Get
        Set(ByVal value As ColumnTranslationDelegate)
            _ColumnTranslationFunction = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the table's headers with the translation mapping applied in place. Headers missing
    ''' from the mapping keep their own name. For example, a mapping of "Qty" to "Quantity" makes
    ''' that column's stored keys start with "Quantity_". This lets a saved format match a table
    ''' whose visible headers differ.
    ''' </summary>
    Private Shared Function GetSourceColumnHeaders(ByVal lo As xl.ListObject, _
            ByVal useTranslationDictionary As Boolean) As IList(Of String)
        Dim headers As IList(Of String) = GetColumnHeaders(lo)
        If useTranslationDictionary AndAlso ColumnTranslationFunction IsNot Nothing Then
            Dim translations As IDictionary(Of String, String) = ColumnTranslationFunction.Invoke(lo)
            If translations IsNot Nothing Then
                For i As Integer = 0 To headers.Count - 1
                    If translations.ContainsKey(headers(i)) Then
                        headers(i) = translations(headers(i))
                    End If
                Next
            End If
        End If
        Return headers
    End Function

    ''' <summary>
    ''' Saves nothing for tables without a header row or with a single column.
    ''' </summary>
    Friend Shared Sub SaveFormat(ByVal lo As xl.ListObject, ByVal setName As String, _
            ByVal dataSheetName As String, ByVal isTableViewsFormat As Boolean, _
            ByVal useTranslationDictionary As Boolean, ByVal saveValidation As Boolean)
        Dim disableTableFormat As Boolean
        CheckDisableTableFormat(disableTableFormat)
        If disableTableFormat Then Exit Sub

        ' From here on, a failing Excel call skips only its own statement and saving continues.
        On Error Resume Next

        Dim app As xl.Application = lo.Application
        Dim sh As xl.Worksheet = lo.Parent
        Dim wb As xl.Workbook = sh.Parent

        If Not lo.ShowHeaders Then Exit Sub
        If lo.ListColumns.Count = 1 Then Exit Sub

        Dim dataSheet As xl.Worksheet = wb.Worksheets(dataSheetName)

        Dim activeSheet As Object = app.ActiveSheet
        Dim eventsEnabled As Boolean = app.EnableEvents
        ' Events are suppressed around each sheet switch or delete so workbook handlers do not run
        ' during the save.
        If eventsEnabled Then app.EnableEvents = False
        CType(sh, xl._Worksheet).Activate()
        If eventsEnabled Then app.EnableEvents = eventsEnabled

        ' The save array is pre-sized at 100 slots per column.
        ResetSaveArray(lo.ListColumns.Count * 100)

        Dim defaultProperties As New Dictionary(Of String, Object)
        If Not isTableViewsFormat Then
            ' A cell near the far corner of the sheet serves as an unformatted reference whose
            ' properties count as defaults. ColumnWidth and NumberFormat are dropped from this
            ' set, so they are not treated as defaults. GeneralNumberFormatLocal is Shared, so it
            ' is read only the first time.
            Dim defaultCell As xl.Range = sh.Cells(sh.Rows.Count - 1, sh.Columns.Count - 1)
            LoadRangeDefaultProperties(defaultCell, defaultProperties)
            defaultProperties.Remove("ColumnWidth")
            defaultProperties.Remove("NumberFormat")
            If String.IsNullOrEmpty(GeneralNumberFormatLocal) Then
                GeneralNumberFormatLocal = CStr(defaultCell.NumberFormatLocal)
            End If
        End If

        AddSaveValue("", "ListObjectName", lo.Name)

        Dim headers As IList(Of String) = GetSourceColumnHeaders(lo, useTranslationDictionary)

        ' With no data rows, the insert row provides the per-column cells.
        Dim dataRange As xl.Range = lo.DataBodyRange
        If dataRange Is Nothing Then
            dataRange = lo.InsertRowRange
        End If

        SaveListTotals(lo, headers)

        If Not isTableViewsFormat Then
            SaveTableDesign(lo)
        End If

        If eventsEnabled Then app.EnableEvents = False
        ' SpecialCells raises an error when no validated cells exist. Under Resume Next,
        ' validationRange then stays Nothing, so validation saving is skipped.
        Dim validationRange As xl.Range = dataRange.SpecialCells(xl.XlCellType.xlCellTypeAllValidation)
        If eventsEnabled Then app.EnableEvents = eventsEnabled

        Dim validationSheet As xl.Worksheet = Nothing

        ' The first data cell of each column represents the whole column.
        For i As Integer = 0 To headers.Count - 1
            Dim header As String = headers(i)
            Dim cell As xl.Range = dataRange.Cells(1, i + 1)

            AddSaveValue(header, "EntireColumn.Hidden", cell.EntireColumn.Hidden)

            If isTableViewsFormat Then Continue For

            ' The A1 address, such as "$C$5", lets LoadFormat detect columns that have moved since
            ' the save.
            AddSaveValue(header, "Address", cell.Address(, , xl.XlReferenceStyle.xlA1))

            Dim formula As Object = cell.FormulaR1C1
            ' Only real formulas are stored; constants and empty cells are not.
            If Left(CStr(formula), 1) = "=" Then
                AddSaveValue(header, "FormulaR1C1", formula)
            End If

            SaveColumnRangeProperties(cell, header, defaultProperties)

            If saveValidation AndAlso validationRange IsNot Nothing AndAlso _
                    app.Intersect(cell, validationRange) IsNot Nothing Then
                ' validationSheet can be set here and is shared across columns; it is deleted
                ' after conditional formats have used it.
                SaveColumnValidation(cell, header, validationSheet)
            End If
        Next

        If Not isTableViewsFormat Then
            With dataSheet
                If eventsEnabled Then app.EnableEvents = False
                CType(.Rows(.UsedRange.Rows.Count + 100), xl.Range).Delete()
                If eventsEnabled Then app.EnableEvents = eventsEnabled
            End With
            SaveFormatConditions(lo, headers, validationSheet)
        End If

        SaveAutoFilters(lo, headers)
        SaveSortProperties(lo, headers)

        If Not isTableViewsFormat Then
            SaveWindowProperties(lo)
            SavePageSetupProperties(sh.PageSetup, dataSheet.PageSetup)
        End If

        ' Alerts are turned off so the sheet delete does not show Excel's confirmation prompt.
        If validationSheet IsNot Nothing Then
            Dim alertsDisplayed As Boolean = app.DisplayAlerts
            If alertsDisplayed Then app.DisplayAlerts = False
            If eventsEnabled Then app.EnableEvents = False
            validationSheet.Delete()
            If alertsDisplayed Then app.DisplayAlerts = alertsDisplayed
        End If

        If eventsEnabled Then app.EnableEvents = False
        ' Reactivates the sheet that was active before the save, late-bound because it may not be
        ' a worksheet.
        CallByName(activeSheet, "Activate", CallType.Method)
        If eventsEnabled Then app.EnableEvents = eventsEnabled

        ' Everything collected is written only at this point, into the store for setName and
        ' dataSheetName.
        SaveSaveArray(wb, setName, dataSheetName)
    End Sub

    ''' <summary>
    ''' Returns False when there is no set name, no header row, or no stored properties. When root
    ''' is given, properties come from XML instead of the workbook store.
    ''' </summary>
    Friend Shared Function LoadFormat(ByVal lo As xl.ListObject, ByVal setName As String, _
            ByVal dataSheetName As String, ByVal isTableViewsFormat As Boolean, _
            ByVal useTranslationDictionary As Boolean, ByVal root As XmlNode) As Boolean
        If String.IsNullOrEmpty(setName) Then Return False

        On Error Resume Next

        Dim sh As xl.Worksheet = lo.Parent
        Dim wb As xl.Workbook = sh.Parent

        If Not lo.ShowHeaders Then Return False

        Dim loadedColumns As New List(Of String)
        If root Is Nothing Then
            LoadPropertiesCache(wb, setName, dataSheetName, loadedColumns)
        Else
            LoadPropertiesCacheFromXml(root, loadedColumns)
        End If

        If Not HasLoadedProperties() Then Return False

        Dim srcAddressColumns As Dictionary(Of String, Integer) = Nothing
        Dim newAddressColumns As Dictionary(Of String, Integer) = Nothing

        If Not isTableViewsFormat Then
            srcAddressColumns = New Dictionary(Of String, Integer)
            newAddressColumns = New Dictionary(Of String, Integer)

            ' Builds the saved left-to-right order of columns. Each address loses its "$" signs
            ' and gets a two-digit length prefix, so sorting orders by length and then by text.
            ' For example, "$B$5" becomes "02$B5" and "$AA$5" becomes "03$AA5", so B sorts before
            ' AA. After removing the prefix, "$B5" maps to 1 and "$AA5" maps to 2.
            Dim addresses As New List(Of String)
            For i As Integer = 0 To loadedColumns.Count - 1
                Dim column As String = loadedColumns(i)
                Dim address As String = GetStringProperty(column & "_Address")
                If Not String.IsNullOrEmpty(address) Then
                    addresses.Add(address.Length.ToString("D2", CultureInfo.InvariantCulture) & _
                        "$" & address.Replace("$", ""))
                End If
            Next
            addresses.Sort()
            For i As Integer = 0 To addresses.Count - 1
                srcAddressColumns(addresses(i).Substring(2)) = i + 1
            Next

            Dim defaultCell As xl.Range = sh.Cells(sh.Rows.Count - 1, sh.Columns.Count - 1)
            If String.IsNullOrEmpty(GeneralNumberFormatLocal) Then
                GeneralNumberFormatLocal = CStr(defaultCell.NumberFormatLocal)
            End If
        End If

        Dim app As xl.Application = lo.Application
        Dim activeSheet As Object = app.ActiveSheet
        ' Both the original selection and the table sheet's selection are kept so each can be
        ' restored after activating the table sheet.
        Dim selection As xl.Range = app.Selection
        Dim sheetSelection As xl.Range = selection
        Dim eventsEnabled As Boolean = app.EnableEvents

        Dim activeSheetName As String = CStr(CallByName(activeSheet, "Name", CallType.Get))
        If activeSheetName <> sh.Name Then
            If eventsEnabled Then app.EnableEvents = False
            CType(sh, xl._Worksheet).Activate()
            If eventsEnabled Then app.EnableEvents = eventsEnabled
            sheetSelection = app.Selection
        End If

        Dim tableRange As xl.Range = lo.Range
        ' Unhides all table columns first, so only the stored hidden flags take effect.
        tableRange.EntireColumn.Hidden = False

        Dim hasRowNumbers As Boolean = ListObjectExtensions.HasRowNumbers(lo)
        ' The row-number column is hidden by default unless a hidden flag was stored for it.
        If hasRowNumbers Then
            If GetProperty("_RowNum_EntireColumn.Hidden") Is Nothing Then
                CType(tableRange.Cells(1, 1), xl.Range).EntireColumn.Hidden = True
            End If
        End If

        If Not isTableViewsFormat Then
            ' Existing validation and conditional formats are cleared before the stored ones are
            ' reapplied.
            tableRange.Validation.Delete()
            tableRange.FormatConditions.Delete()
            RestoreFormulaColumns(lo, loadedColumns)
        End If

        Dim headers As IList(Of String) = GetSourceColumnHeaders(lo, useTranslationDictionary)

        LoadColumnFormats(lo, headers, isTableViewsFormat, srcAddressColumns, newAddressColumns)

        If Not isTableViewsFormat Then
            LoadTableDesign(lo)
            LoadFormatConditions(lo, srcAddressColumns, newAddressColumns)
            LoadWindowProperties(lo)
            LoadPageSetupProperties(lo)
        End If

        LoadSortProperties(lo, headers, True)
        LoadAutoFilters(lo, headers)
        LoadListTotals(lo, headers)

        ' Restores the table sheet's selection, then the previously active sheet, then its
        ' selection, in that order, so each sheet keeps its own selection.
        If eventsEnabled Then app.EnableEvents = False
        sheetSelection.Select()
        CallByName(activeSheet, "Activate", CallType.Method)
        selection.Select()
        If eventsEnabled Then app.EnableEvents = eventsEnabled

        Return True
    End Function

    ''' <summary>
    ''' Applies stored per-column settings only to columns that have a stored hidden flag; other
    ''' columns are left as they are.
    ''' </summary>
    Private Shared Sub LoadColumnFormats(ByVal lo As xl.ListObject, ByVal headers As IList(Of String), _
            ByVal isTableViewsFormat As Boolean, _
            ByVal srcAddressColumns As Dictionary(Of String, Integer), _
            ByVal newAddressColumns As Dictionary(Of String, Integer))
        Dim app As xl.Application = lo.Application
        Dim hiddenRange As xl.Range = Nothing

        ' Maps each column property to a dictionary from value to range, so columns sharing a
        ' value can be set together in one assignment.
        Dim propertyRanges As New Dictionary(Of String, IDictionary(Of Object, xl.Range))
        For Each propName As String In Properties.ColumnProperties
            propertyRanges(propName) = New Dictionary(Of Object, xl.Range)
        Next

        For i As Integer = 0 To headers.Count - 1
            Dim header As String = headers(i)
            Dim hidden As Object = GetProperty(header & "_EntireColumn.Hidden")
            If hidden IsNot Nothing Then
                Dim columnRange As xl.Range = lo.ListColumns(i + 1).DataBodyRange
                If columnRange Is Nothing Then
                    ' With no data rows, the column's cell in the insert row is used.
                    columnRange = lo.InsertRowRange.Cells(i + 1)
                End If
                Dim cell As xl.Range = columnRange.Cells(1, 1)
                If CBool(hidden) Then
                    ' Hidden cells are unioned and hidden in a single call at the end.
                    hiddenRange = If(hiddenRange Is Nothing, cell, app.Union(cell, hiddenRange))
                End If

                If Not isTableViewsFormat Then
                    Dim address As String = GetStringProperty(header & "_Address")
                    If Not String.IsNullOrEmpty(address) Then
                        address = "$" & address.Replace("$", "")
                        Dim srcColumn As Integer
                        ' Records a column whose saved position differs from its current one. For
                        ' example, "$B5" saved as column 1 but now at column 3 gives
                        ' newAddressColumns("$B5") = 3, which LoadFormatConditions receives.
                        If srcAddressColumns.TryGetValue(address, srcColumn) AndAlso srcColumn <> i + 1 Then
                            newAddressColumns(address) = i + 1
                        End If
                    End If
                    LoadColumnRangeProperties(app, columnRange, header, propertyRanges)
                    LoadColumnValidation(columnRange, header)
                End If
            End If
        Next

        ' Writes each grouped value to its combined range. Property names other than these five
        ' are not applied here.
        For Each propertyPair In propertyRanges
            For Each valuePair In propertyPair.Value
                Select Case propertyPair.Key
                    Case "ColumnWidth"
                        valuePair.Value.ColumnWidth = valuePair.Key
                    Case "WrapText"
                        valuePair.Value.WrapText = valuePair.Key
                    Case "NumberFormat"
                        valuePair.Value.NumberFormat = valuePair.Key
                    Case "HorizontalAlignment"
                        valuePair.Value.HorizontalAlignment = valuePair.Key
                    Case "VerticalAlignment"
                        valuePair.Value.VerticalAlignment = valuePair.Key
                End Select
            Next
        Next

        If hiddenRange IsNot Nothing Then
            hiddenRange.EntireColumn.Hidden = True
        End If
    End Sub

End Class
End Namespace
