' Saves and restores the conditional formatting of an Excel table (ListObject) through the Store
' key-value helper, filing each rule under a column header. On save, SaveFormatConditions narrows
' each multi-column rule to its first column so the rule is recorded once, under that column, with
' its original address and column span. It then puts the original ranges back. On load,
' LoadFormatConditions rebuilds the rules column by column, widens them to the saved span and
' replays the saved priorities. Late-bound CallByName reaches members that differ between
' condition types, and the data bar and cell-format helpers copy nested COM properties under
' dotted key prefixes.
Imports System.Globalization
Imports System.Text
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel


Namespace Galtario.ExcelFormats
    Partial Friend NotInheritable Class ExcelTableFormat

        Private Shared _ColumnTranslationFunction As ColumnTranslationDelegate

        ''' <summary>
        ''' Each string array lists COM property names that the Store helpers copy by name between
        ''' an Excel object and stored values. The load code reads them back with the key column
        ''' name &amp; prefix &amp; property name, for example "MinPoint.Type".
        ''' </summary>
        Private Shared PointProperties() As String = New String() {"Type", "Value"}
        Private Shared NegativeBarFormatProperties() As String = New String() {"BorderColorType", "ColorType"}
        Private Shared DataBarProperties() As String = New String() {"AxisPosition", "BarFillType", "Direction", "Formula", "PercentMax", _
                                                                     "PercentMin", "ShowValue"}
        ''' <summary>
        ''' Each value is passed as the index argument to a condition's Borders and is also written
        ''' into the key prefix, so 7 is stored under "Border7.".
        ''' </summary>
        Private Shared FormatConditionBorders() As Integer = New Integer() {7, 10, 8, 9}
        Private Shared FormatConditionsCommonProperties() As String = New String() {"Type", "Priority", "StopIfTrue"}
        Private Shared FormatConditionsProperties() As String = New String() {"DateOperator", "Formula1", "Formula2", "Operator", "Text", "TextOperator"}
        Private Shared AboveAverageProperties() As String = New String() {"AboveBelow"}
        Private Shared ColorScaleProperties() As String = New String() {"Type", "Value"}
        Private Shared IconSetProperties() As String = New String() {"PercentileValues", "ReverseOrder", "ShowIconOnly"}
        Private Shared IconCriteriaProperties() As String = New String() {"Type", "Value", "Operator"}
        Private Shared Top10Properties() As String = New String() {"Percent", "Rank", "TopBottom"}
        Private Shared UniqueValuesProperties() As String = New String() {"DupeUnique"}

        Private Shared FormulaChars() As Char = New Char() {"="c, "("c, "+"c, "-"c, "*"c, "/"c, ":"c, ","c, ";"c}

#Region "  Save Table Properties  "

        Private Shared ColumnBorders() As Excel.XlBordersIndex = New Excel.XlBordersIndex() {Excel.XlBordersIndex.xlEdgeLeft, Excel.XlBordersIndex.xlEdgeRight}

#Region "  Table Columns Data Validation  "

        Private Shared ValidationManualProperties() As String = New String() {"Type", "AlertStyle", "Operator", "Formula1", "Formula2"}
        Private Shared ValidationProperties() As String = New String() {"IgnoreBlank", "InCellDropdown", "InputTitle", "InputMessage", _
                                                                        "ErrorTitle", "ErrorMessage", "ShowInput", "ShowError"}

#End Region ' Table Columns Data Validation

        Private Shared PageSetupManualProperties() As String = New String() {"Orientation", "FitToPagesWide", "FitToPagesTall", "Zoom"}
        Private Shared PageSetupProperties() As String = New String() {"PaperSize", "LeftHeader", "CenterHeader", "RightHeader", "LeftFooter", _
                                                                       "CenterFooter", "RightFooter", "LeftMargin", "RightMargin", "TopMargin", _
                                                                       "BottomMargin", "HeaderMargin", "FooterMargin", "PrintHeadings", "PrintGridlines", _
                                                                       "PrintComments", "CenterHorizontally", "CenterVertically", "Draft", "FirstPageNumber", _
                                                                       "Order", "BlackAndWhite", "PrintErrors", "OddAndEvenPagesHeaderFooter", _
                                                                       "DifferentFirstPageHeaderFooter", "ScaleWithDocHeaderFooter", "AlignMarginsHeaderFooter"}
        ''' <summary>
        ''' Every name here also appears in PageSetupProperties.
        ''' </summary>
        Private Shared HeaderFooterProperties() As String = New String() {"LeftHeader", "CenterHeader", "RightHeader", "LeftFooter", "CenterFooter", "RightFooter"}

#End Region ' Save Table Properties

#Region "  Save Format Conditions  "

        ''' <summary>
        ''' Runs in three passes over the table body. The first records each rule's address and
        ''' column count by priority and narrows multi-column rules to their first column. The
        ''' second saves the rules found in each column. The third restores every narrowed rule to
        ''' its recorded address. Priority is the join key between the passes, so it must identify
        ''' one rule within the body's FormatConditions.
        ''' </summary>
        Private Shared Sub SaveFormatConditions(ByVal lo As ListObject, ByVal headers As IList(Of String), ByRef tempSheet As Worksheet)
            Dim A As Excel.Application = lo.Application
            Dim bodyRange As Range = lo.DataBodyRange
            ' An empty table has no DataBodyRange, so the insert row stands in as the body and
            ' rowsCount becomes the height of that row.
            If bodyRange Is Nothing Then
                bodyRange = lo.InsertRowRange
            End If

            Dim rowsCount As Integer = bodyRange.Rows.Count

            ' Both dictionaries are filled before any range is narrowed, so they hold each rule's
            ' original span and address.
            Dim condsColumns As New Dictionary(Of Integer, Integer) ' by priority
            Dim condsAddresses As New Dictionary(Of Integer, String) ' by priority
            Dim evEna As Boolean = A.EnableEvents

            Dim tableCol As Integer = bodyRange.Column

            With bodyRange.FormatConditions
                For i As Integer = 1 To .Count
                    Dim fco As Object = .Item(i)
                    Dim appliesTo As Excel.Range = CallByName(fco, "AppliesTo", CallType.Get)
                    Dim priority As Integer = CallByName(fco, "Priority", CallType.Get)
                    Dim columnsCount As Integer = appliesTo.Columns.Count
                    condsAddresses.Add(priority, appliesTo.Address(, , XlReferenceStyle.xlA1))
                    condsColumns.Add(priority, columnsCount)

                    ' Only rules that cover every body row and more than one column are narrowed.
                    ' For example, a rule on C2:D100 over a 99-row body becomes C2:C100, so in the
                    ' second pass it appears only under column C. Events are switched off around
                    ' the change, and EnableEvents is set back only if it was on to begin with.
                    If columnsCount > 1 And appliesTo.Rows.Count >= rowsCount Then
                        If evEna Then A.EnableEvents = False
                        Try
                            CallByName(fco, "ModifyAppliesToRange", CallType.Method, appliesTo.Columns(1))
                        Finally
                            If evEna Then A.EnableEvents = evEna
                        End Try
                    End If
                Next

            End With

            ' headers is indexed in step with the body's columns, so the header at index k names
            ' body column k + 1.
            For hdrsIdx As Integer = 0 To headers.Count - 1
                Dim header As String = headers(hdrsIdx)
                Dim condIdx As Integer = 0
                With CType(bodyRange.Columns(hdrsIdx + 1), Excel.Range).FormatConditions
                    For i As Integer = 1 To .Count
                        Try
                            Dim fco As Object = .Item(i)
                            Dim appliesTo As Excel.Range = CallByName(fco, "AppliesTo", CallType.Get)

                            ' A column's FormatConditions also return rules that only partly cover
                            ' it. Rules shorter than the body are never saved, and rules starting
                            ' in another column are skipped so that a rule spanning several
                            ' columns is saved once.
                            If appliesTo.Rows.Count < rowsCount Then Continue For
                            If appliesTo.Column <> hdrsIdx + tableCol Then Continue For

                            ' condIdx numbers the saved rules per column from 1, giving key
                            ' prefixes "FormatConditions(1).", "FormatConditions(2).", and so on,
                            ' independent of the rule's priority.
                            condIdx += 1
                            Dim propParent As String = String.Format(CultureInfo.InvariantCulture, "FormatConditions({0}).", condIdx)
                            Dim priority As Integer = CallByName(fco, "Priority", CallType.Get)
                            Dim columnsCount As Integer = condsColumns(priority)
                            ' A rule spanning as many columns as there are headers is flagged as
                            ' whole-table. For example, with 5 headers, a rule on B2:F100 gets
                            ' AppliesToTable. A narrower multi-column rule records its width
                            ' instead, and a single-column rule records neither.
                            If columnsCount = headers.Count Then
                                Store.AddSaveValue(header, String.Concat(propParent, "AppliesToTable"), True)
                            ElseIf columnsCount > 1 Then
                                Store.AddSaveValue(header, String.Concat(propParent, "ColumnsCount"), columnsCount)
                            End If
                            Store.AddSaveValue(header, String.Concat(propParent, "AppliesTo.Address"), condsAddresses(priority))

                            SaveFormatCondition(fco, header, propParent, tempSheet)
                        Catch ex As System.Runtime.InteropServices.COMException
                            MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation, "Table Conditional Format Save")
                        End Try
                    Next
                End With

            Next

            ' Rules whose current address differs from the recorded one are exactly those narrowed
            ' in the first pass. They are put back, so saving leaves the workbook's formatting as
            ' it was.
            With bodyRange.FormatConditions
                For i As Integer = 1 To .Count
                    Dim fco As Object = .Item(i)
                    Dim appliesTo As Excel.Range = CallByName(fco, "AppliesTo", CallType.Get)
                    Dim priority As Integer = CallByName(fco, "Priority", CallType.Get)
                    Dim addr As String = condsAddresses(priority)
                    If appliesTo.Address(, , XlReferenceStyle.xlA1) = addr Then Continue For

                    ' The saved address joins areas with commas, which the rule's worksheet
                    ' Range accepts as they are.
                    Try
                        CallByName(fco, "ModifyAppliesToRange", CallType.Method, appliesTo.Worksheet.Range(addr))
                    Catch ex As System.Runtime.InteropServices.COMException
                        MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation, "Table Conditional Format Save")
                    End Try
                Next

            End With

        End Sub

#End Region ' Save Format Condistions

#Region "  Load Format Conditions  "

        ''' <summary>
        ''' Rebuilds the saved rules for each list column and then deletes any temporary sheet used
        ''' while loading. It then widens the rules to their saved spans and finally reorders them
        ''' by saved priority. Errors from the priority step are gathered in sbError, together with
        ''' any text LoadFormatCondition adds, and shown once at the end.
        ''' </summary>
        Private Shared Sub LoadFormatConditions(ByVal lo As ListObject, ByVal srcAddressColumns As Dictionary(Of String, Integer), ByVal newAddressColumns As Dictionary(Of String, Integer))
            Dim bodyRange As Range = lo.DataBodyRange
            If bodyRange Is Nothing Then
                bodyRange = lo.InsertRowRange
            End If

            Dim A As Excel.Application = lo.Application
            Dim sh As Worksheet = CType(lo.Parent, Worksheet)

            Dim sbError As New StringBuilder()
            Dim tempSheet As Excel.Worksheet = Nothing
            Dim appliesToTable As New List(Of Boolean)
            Dim appliesToColumns As New List(Of Integer)

            Dim condFmts As New SortedList(Of Integer, Object)

            ' When the table has row numbers, only the first list column is read under the key
            ' "_RowNum" instead of its own name. The flag is cleared right away so that later
            ' columns use their names.
            Dim hasRowNumbers As Boolean = lo.HasRowNumbers()
            For Each lc As Excel.ListColumn In lo.ListColumns
                Dim header As String = lc.Name
                If hasRowNumbers Then
                    header = "_RowNum"
                    hasRowNumbers = False
                End If

                ' Rules for a column are read in sequence from index 1. The first index with no
                ' stored Type ends the column, and 1000 is the hard upper limit.
                For i1 As Integer = 1 To 1000
                    Dim propParent As String = String.Format(CultureInfo.InvariantCulture, "_FormatConditions({0}).", i1)
                    Dim t As Object = Store.GetProperty(header & propParent & "Type")
                    If t Is Nothing Then Exit For

                    Dim lcRange As Range = lc.DataBodyRange
                    ' For an empty table the column's cell in the insert row is used, chosen by
                    ' the column's position in the table.
                    If lcRange Is Nothing Then
                        lcRange = lo.InsertRowRange.Cells(lc.Index)
                    End If

                    Dim fco As Object = LoadFormatCondition(t, lcRange, header, propParent, tempSheet, sbError, srcAddressColumns, newAddressColumns)
                    ' The two lists grow in the order rules are created. The widening loop below
                    ' reads them by the index of bodyRange.FormatConditions, so it relies on the
                    ' rules being listed there in that same order.
                    If fco IsNot Nothing Then
                        appliesToTable.Add(Store.GetBooleanProperty(header & propParent & "AppliesToTable"))
                        ' A rule saved without ColumnsCount gives Nothing here, which CInt turns
                        ' into 0, so such a rule is not widened.
                        appliesToColumns.Add(CInt(Store.GetProperty(header & propParent & "ColumnsCount")))
                        ' Keyed by saved priority. Two rules with the same stored priority would
                        ' leave only the later one in the list.
                        condFmts(CInt(Store.GetProperty(header & propParent & "Priority"))) = fco
                    End If
                Next

            Next

            Dim dispAlerts As Boolean = A.DisplayAlerts
            Dim evEna As Boolean = A.EnableEvents
            ' tempSheet is deleted only if LoadFormatCondition left a worksheet in it. Alerts are
            ' turned off so Excel does not ask to confirm the delete, and both settings are set
            ' back only if they were on before.
            If tempSheet IsNot Nothing Then
                If dispAlerts Then A.DisplayAlerts = False
                If evEna Then A.EnableEvents = False
                Try
                    tempSheet.Delete()
                Finally
                    If evEna Then A.EnableEvents = evEna
                    If dispAlerts Then A.DisplayAlerts = dispAlerts
                End Try
            End If

            ' Whole-table rules are stretched over the full body. Multi-column rules keep their
            ' start column and are widened across the body's rows to the saved column count.
            For i1 As Integer = 1 To bodyRange.FormatConditions.Count
                If appliesToTable(i1 - 1) Then
                    CallByName(bodyRange.FormatConditions.Item(i1), "ModifyAppliesToRange", CallType.Method, bodyRange)
                ElseIf appliesToColumns(i1 - 1) > 1 Then
                    Dim fco As Object = bodyRange.FormatConditions.Item(i1)
                    Dim rngR As Range = CallByName(fco, "AppliesTo", CallType.Get)
                    ' For example, a rule now on column D with a saved count of 3, over body rows
                    ' 2 to 51, becomes D2:F51.
                    Dim rngN As Range = sh.Range(sh.Cells(bodyRange.Row, rngR.Column), sh.Cells(bodyRange.Row + bodyRange.Rows.Count - 1, rngR.Column + appliesToColumns(i1 - 1) - 1))
                    CallByName(fco, "ModifyAppliesToRange", CallType.Method, rngN)
                End If
            Next

            ' The SortedList is in ascending priority order, so walking it backwards calls
            ' SetFirstPriority on the highest number first and on priority 1 last. Each call
            ' pushes the earlier ones down one place. For saved priorities 1, 2 and 3, the calls
            ' on 3, then 2, then 1 leave the rules in order 1, 2, 3.
            For i1 As Integer = condFmts.Count - 1 To 0 Step -1
                Try
                    CallByName(condFmts.Values(i1), "SetFirstPriority", CallType.Method)
                Catch ex As System.Runtime.InteropServices.COMException
                    sbError.AppendLine("Restoring Priorities:")
                    sbError.AppendLine(ex.Message & vbCrLf & vbCrLf & ex.StackTrace)
                End Try
            Next

            ' The error summary is shown only if DisplayAlerts was on when the load started.
            If dispAlerts AndAlso sbError.Length > 0 Then
                MsgBox(sbError.ToString(), MsgBoxStyle.Exclamation, "SaveToDB Loading Conditional Formats")
            End If

        End Sub

#End Region ' Load Format Conditions

#Region "  Handy methods to save Format Condition objects  "

        ''' <summary>
        ''' Writes the data bar's scalar properties, then its min and max points, axis and bar
        ''' colors, border, and negative-bar format. Each nested object gets its own key segment,
        ''' such as "BarBorder.Color.".
        ''' </summary>
        Private Shared Sub SaveFormatConditionDataBar(ByVal fcObj As Databar, ByVal columnName As String, ByVal propParent As String)
            ' With On Error Resume Next, a property that fails to read is skipped, and the
            ' remaining properties are still saved.
            On Error Resume Next
            Store.SaveObjectProperties(fcObj, columnName, propParent, DataBarProperties)

#Region "Db properties"

            Dim v1 As Object
            ' Each point stores Type and Value under "MinPoint." or "MaxPoint.".
            ' LoadFormatConditionDataBar reads back these exact keys.
            For Each s1 As String In New String() {"MinPoint", "MaxPoint"}
                v1 = CallByName(fcObj, s1, CallType.Get)
                If v1 IsNot Nothing Then
                    Store.SaveObjectProperties(v1, columnName, propParent & s1 & ".", PointProperties)
                End If
            Next

            Dim v2 As Object = CallByName(fcObj, "AxisColor", CallType.Get)
            SaveColorProperties(v2, columnName, propParent & "AxisColor.", Nothing)

            Dim v3 As Object = CallByName(fcObj, "BarColor", CallType.Get)
            SaveColorProperties(v3, columnName, propParent & "BarColor.", Nothing)

            Dim border As Excel.DataBarBorder = CallByName(fcObj, "BarBorder", CallType.Get)
            If border IsNot Nothing Then

                Store.SaveObjectProperty(border, columnName, propParent & "BarBorder.", "Type")
                Dim v As Object = CallByName(border, "Color", CallType.Get)
                SaveColorProperties(v, columnName, propParent & "BarBorder.Color.", Nothing)
            End If

            Dim v5 As Object = CallByName(fcObj, "NegativeBarFormat", CallType.Get)
            If v5 IsNot Nothing Then

                Store.SaveObjectProperties(v5, columnName, propParent & "NegativeBarFormat.", NegativeBarFormatProperties)
                Dim v As Object = CallByName(v5, "Color", CallType.Get)
                SaveColorProperties(v, columnName, propParent & "NegativeBarFormat.Color.", Nothing)
                Dim v6 As Object = CallByName(v5, "BorderColor", CallType.Get)
                SaveColorProperties(v6, columnName, propParent & "NegativeBarFormat.BorderColor.", Nothing)
            End If
#End Region ' Db properties

        End Sub

        ''' <summary>
        ''' Mirrors SaveFormatConditionDataBar, key for key. The points are applied through Modify
        ''' with their stored type and value before the scalar properties and colors are loaded.
        ''' Under On Error Resume Next, a step that fails is skipped and the rest still load.
        ''' </summary>
        Private Shared Sub LoadFormatConditionDataBar(ByVal fcObj As Databar, ByVal columnName As String, ByVal propParent As String)
            On Error Resume Next
            With fcObj
#Region "Db properties"

                Dim p1, p2 As Object
                p1 = Store.GetProperty(columnName & propParent & "MinPoint.Type")
                p2 = Store.GetProperty(columnName & propParent & "MinPoint.Value")
                ' CType turns the stored value into the condition-value type enum. A missing Type
                ' reaches it as Nothing, which becomes 0.
                .MinPoint.Modify(CType(p1, Excel.XlConditionValueTypes), p2)

                p1 = Store.GetProperty(columnName & propParent & "MaxPoint.Type")
                p2 = Store.GetProperty(columnName & propParent & "MaxPoint.Value")
                .MaxPoint.Modify(CType(p1, Excel.XlConditionValueTypes), p2)
#End Region ' Db properties
            End With

            Store.LoadObjectProperties(fcObj, columnName, propParent, DataBarProperties)

            Dim v2 As Object = CallByName(fcObj, "AxisColor", CallType.Get)
            LoadColorProperties(v2, columnName, propParent & "AxisColor.")

            Dim v3 As Object = CallByName(fcObj, "BarColor", CallType.Get)
            LoadColorProperties(v3, columnName, propParent & "BarColor.")

            Dim border As Excel.DataBarBorder = CallByName(fcObj, "BarBorder", CallType.Get)
            If border IsNot Nothing Then

                Dim p As Object = Store.GetProperty(columnName & propParent & "BarBorder.Type")
                ' The border type is set only when a value was stored. The border color is loaded
                ' whether or not it was.
                If p IsNot Nothing Then border.Type = CType(p, Excel.XlDataBarBorderType)
                Dim v As Object = CallByName(border, "Color", CallType.Get)
                LoadColorProperties(v, columnName, propParent & "BarBorder.Color.")
            End If

            Dim v5 As Object = CallByName(fcObj, "NegativeBarFormat", CallType.Get)
            If v5 IsNot Nothing Then
                Store.LoadObjectProperties(v5, columnName, propParent & "NegativeBarFormat.", NegativeBarFormatProperties)
                Dim v As Object = CallByName(v5, "Color", CallType.Get)
                LoadColorProperties(v, columnName, propParent & "NegativeBarFormat.Color.")
                Dim v6 As Object = CallByName(v5, "BorderColor", CallType.Get)
                LoadColorProperties(v6, columnName, propParent & "NegativeBarFormat.BorderColor.")
            End If

        End Sub

        ''' <summary>
        ''' Saves the cell formatting a rule applies: its number format, font, interior, and one
        ''' border for each index in FormatConditionBorders. Under On Error Resume Next, any part
        ''' that cannot be read is skipped.
        ''' </summary>
        Private Shared Sub SaveFormatConditionCellProperties(ByVal fcObj As Object, ByVal columnName As String, ByVal propParent As String)
            On Error Resume Next
            Dim v1 As Object = CallByName(fcObj, "NumberFormat", CallType.Get)
            If v1 IsNot Nothing Then
                ' A number format equal to the local name of General is stored as "General", so
                ' the stored value does not depend on the language Excel runs in.
                If v1.ToString = GeneralNumberFormatLocal Then
                    v1 = "General"
                End If
                Store.AddSaveValue(columnName, String.Concat(propParent, "NumberFormat"), v1)
            End If

            Dim v2 As Object = CallByName(fcObj, "Font", CallType.Get)
            SaveFontProperties(v2, columnName, propParent & "Font.", Nothing)
            Dim v3 As Object = CallByName(fcObj, "Interior", CallType.Get)
            SaveInteriorProperties(v3, columnName, propParent & "Interior.", Nothing)

            ' Each border goes under a prefix built from its index, for example propParent &
            ' "Border10.".
            For Each i1 As Integer In FormatConditionBorders
                Dim v As Object = CallByName(fcObj, "Borders", CallType.Get, i1)
                Dim propP As String = propParent & String.Format(CultureInfo.InvariantCulture, "Border{0}.", i1)
                SaveBorderProperties(v, columnName, propP)
            Next

        End Sub

#End Region ' Handy methods to save Format Condition objects

    End Class
End Namespace
