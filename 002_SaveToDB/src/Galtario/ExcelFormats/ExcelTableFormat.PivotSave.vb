Imports System.Globalization

Namespace Galtario.ExcelFormats
Partial Friend NotInheritable Class ExcelTableFormat

    ''' <summary>extracts unknown sheet names from a formula and creates them.</summary>
    ''' <param name="wb">The workbook object which should contain the sheets</param>
    ''' <param name="activeSheet">The currently active sheet</param>
    ''' <param name="formula">The formula string</param>
    ''' <remarks>Called before a format condition formula is shifted to a new address.
    ''' Note that the passed formula should be in A1 style local Excel format.
    ''' </remarks>
    Friend Shared Sub CreateAbsentSheets(ByVal wb As Microsoft.Office.Interop.Excel.Workbook,
                              ByVal activeSheet As Microsoft.Office.Interop.Excel.Worksheet,
                              ByVal formula As String)
        Dim i As Integer = formula.IndexOf("!"c)
        If i < 0 Then Return    ' no sheet references
        Dim newSheet As Object = Nothing
        Dim existingSheets As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        ' A "!" at index 0 has no sheet text before it and ends the loop.
        Do While i > 0
            ' get the text before the "!"
            Dim sheetText As String = formula.Substring(0, i)
            ' strip everything up to the last separating character
            Dim p As Integer = sheetText.LastIndexOfAny(FormulaChars) + 1
            If p >= 0 Then
                Dim sheetName As String = sheetText.Substring(p).Replace("'", "")
                If Not existingSheets.Contains(sheetName) Then
                    If Not Galtario.ExcelCore.ExcelFunctions.SheetExists(wb, sheetName) Then
                        Try
                            ' Added sheets are chained: the first goes after the active sheet and
                            ' each further one after the previous, so they follow the order of the
                            ' formula.
                            If newSheet Is Nothing Then newSheet = activeSheet
                            Dim addedSheet As Microsoft.Office.Interop.Excel.Worksheet = CType(wb.Sheets.Add(, newSheet, , Microsoft.Office.Interop.Excel.XlSheetType.xlWorksheet), Microsoft.Office.Interop.Excel.Worksheet)
                            addedSheet.Name = sheetName
                            newSheet = addedSheet
                        Catch ex As System.Runtime.InteropServices.COMException
                            ' do not store the sheet - continue
                        End Try
                    End If
                    ' The name is recorded even when adding the sheet failed, so a failing name is
                    ' not tried again for the rest of the formula.
                    existingSheets.Add(sheetName)
                End If
            End If
            ' Searches from the character after the current "!" so each reference is visited once.
            i = formula.IndexOf("!"c, i + 1)
        Loop
        ' Adding a sheet activates it, so the original sheet is reactivated, but only if something
        ' was added.
        If newSheet IsNot Nothing Then activeSheet.Activate()
    End Sub

    ''' <summary>Handles cell references in potentially shifted conditional formats</summary>
    ''' <param name="formula">The local A1 formula string</param>
    ''' <param name="srcAddressColumns">The columns referred to in the original format address</param>
    ''' <param name="newAddressColumns">The columns referred to in the new  destination address</param>
    ''' <returns>The shifted formula</returns>
    ''' <remarks>This is a simple textual shifting which may go wrong.<para/>
    ''' Only absolute column references are handled.</remarks>
    Private Shared Function ShiftFormulaColumns(ByVal formula As String,
                                                ByVal srcAddressColumns As Dictionary(Of String, Integer),
                                                ByVal newAddressColumns As Dictionary(Of String, Integer)) As String
        ' Only absolute references are shifted, so a formula without "$" is returned unchanged.
        If newAddressColumns Is Nothing OrElse newAddressColumns.Count = 0 OrElse formula.IndexOf("$"c) < 0 Then
            Return formula
        End If
        Dim replaced As Boolean = False
        For Each newAddress As String In newAddressColumns.Keys
            If formula.IndexOf(newAddress, StringComparison.Ordinal) >= 0 Then  ' case-sensitive replacement!
                Dim i As Integer = newAddressColumns(newAddress)
                For Each oldAddress As KeyValuePair(Of String, Integer) In srcAddressColumns
                    ' The first source key with the same column index is used.
                    If oldAddress.Value = i Then
                        replaced = True
                        ' Each "$" in the inserted text is followed by ChrW(0) so that a later key
                        ' in newAddressColumns cannot match text that was already substituted. For
                        ' example, with "$B" mapped back to "$C" and then "$C" mapped back to
                        ' "$D", "$B" would otherwise end up as "$D".
                        formula = formula.Replace(newAddress, oldAddress.Key.Replace("$", "$" & ChrW(0)))
                        Exit For
                    End If
                Next
            End If
        Next
        If replaced Then
            ' Removes the ChrW(0) markers. This only runs when at least one replacement put
            ' markers in.
            formula = formula.Replace("$" & ChrW(0), "$")
        End If
        Return formula
    End Function

    ''' <summary>Correct format condition formulas depending on locale/A1 issues, and translate potential resulting errors</summary>
    ''' <param name="r">The range containing the conditional formatting</param>
    ''' <param name="oldFormula">The formula to be adapted for the new range</param>
    ''' <param name="oldAddress">The A1 absolute address of ranges to which the formula originally applied, commas separating ranges</param>
    ''' <returns>the formula after potential adjustments</returns>
    Private Shared Function AdaptFormatConditionFormula(ByVal r As Microsoft.Office.Interop.Excel.Range,
                                              ByVal oldFormula As String, ByVal oldAddress As String,
                                              ByRef tempSheet As Microsoft.Office.Interop.Excel.Worksheet) As String
        ' Formulas already containing #REF!, and missing inputs, are returned unchanged.
        If oldAddress Is Nothing OrElse oldFormula Is Nothing OrElse oldFormula.IndexOf("#REF!", StringComparison.OrdinalIgnoreCase) >= 0 Then Return oldFormula
        ' find approximate location of oldFormula: Move it to the new formula's corner
        Dim munged As String
        Dim xl As Microsoft.Office.Interop.Excel.Application = r.Application
        Dim wb As Microsoft.Office.Interop.Excel.Workbook = CType(CType(r.Parent, Microsoft.Office.Interop.Excel.Worksheet).Parent, Microsoft.Office.Interop.Excel.Workbook)
        Dim sel As Microsoft.Office.Interop.Excel.Range = CType(xl.Selection, Microsoft.Office.Interop.Excel.Range)
        Dim selSht As Microsoft.Office.Interop.Excel.Worksheet = sel.Worksheet
        Dim events As Boolean = xl.EnableEvents
        Try
            ' Referenced sheets must exist before the formula is written into a cell on the temp
            ' sheet.
            CreateAbsentSheets(wb, selSht, oldFormula)
            If events Then xl.EnableEvents = False
            Try
                Dim src As Microsoft.Office.Interop.Excel.Range
                Dim dest As Microsoft.Office.Interop.Excel.Range
                ' tempSheet is ByRef. It is created once, handed back for reuse by later calls,
                ' and deleted by the caller.
                If tempSheet Is Nothing Then
                    Dim destSheet As Microsoft.Office.Interop.Excel.Worksheet = r.Worksheet
                    tempSheet = CType(CType(destSheet.Parent, Microsoft.Office.Interop.Excel.Workbook).Worksheets.Add(, , , Microsoft.Office.Interop.Excel.XlSheetType.xlWorksheet), Microsoft.Office.Interop.Excel.Worksheet)
                Else
                    tempSheet.Activate()
                End If
                ' Unqualified xl.Range resolves on the active sheet. That is the temp sheet here,
                ' either newly added (Add activates it) or activated just above.
                src = CType(xl.Range(oldAddress).Cells(1, 1), Microsoft.Office.Interop.Excel.Range)     ' must be the first area which appears only once
                dest = CType(r.Cells(1, 1), Microsoft.Office.Interop.Excel.Range)
                ' The four setters are tried in order, and the first that does not throw wins.
                ' When all fail, the unchanged formula is returned, and the Finally block still
                ' restores the selection and events.
                For i As Integer = 0 To 4
                    Try
                        Select Case i   ' formula setting can go wrong
                            Case 0 : src.Formula = oldFormula
                            Case 1 : src.FormulaLocal = oldFormula
                            Case 2 : src.FormulaR1C1Local = oldFormula
                            Case 3 : src.FormulaR1C1 = oldFormula
                            Case Else
                                Return oldFormula   ' we've tried it all without success
                        End Select
                        Exit For
                    Catch ex As System.Runtime.InteropServices.COMException
                    End Try
                Next
                ' Inserting or deleting rows at the top of the temp sheet moves src, and Excel
                ' adjusts its relative references. The formula then reads as if it had been
                ' entered at dest. Example: src in row 10 and dest in row 3 gives shift -7, so
                ' rows 1:7 are deleted and src lands in row 3.
                Dim shift As Integer = dest.Row - src.Row
                If shift < 0 Then
                    CType(tempSheet.Rows("1:" & (-shift)), Microsoft.Office.Interop.Excel.Range).Delete()
                ElseIf shift > 0 Then
                    CType(tempSheet.Rows("1:" & shift), Microsoft.Office.Interop.Excel.Range).Insert()
                End If
                ' Same for columns. Example: src in column E (5) and dest in column B (2) gives
                ' shift -3, so columns A:C are deleted.
                shift = dest.Column - src.Column
                With tempSheet
                    If shift < 0 Then
                        .Range(.Cells(1, 1), .Cells(1, -shift)).EntireColumn.Delete()
                    ElseIf shift > 0 Then
                        .Range(.Cells(1, 1), .Cells(1, shift)).EntireColumn.Insert()
                    End If
                End With
                ' Read while src sits at dest's position; then cleared so the reused temp sheet
                ' stays empty.
                munged = CStr(src.FormulaLocal)   ' formula in dest-location
                src.ClearContents()
                Return munged
            Finally
                ' Select fails on a range whose sheet is not active, so the selection's sheet is
                ' activated first.
                sel.Worksheet.Activate()  ' the selection's sheet must be active again before selecting
                sel.Select()
                If events Then xl.EnableEvents = events
            End Try
        Catch ex As System.Runtime.InteropServices.COMException
        End Try
        ' Reached only after a COMException; the caller gets the unadapted formula.
        Return oldFormula   ' Error; settings will be ignored
    End Function

    ''' <summary>Helper routine to get the correct formula for save</summary>
    ''' <param name="cell">The cell whose address is used on the temporary sheet</param>
    ''' <param name="formula">The formula to convert</param>
    ''' <returns>The formula in standard (A1, non-local) notation, or the passed formula if it could not be converted</returns>
    Private Shared Function PrepareSaveFormula(ByVal cell As Microsoft.Office.Interop.Excel.Range,
                                               ByVal formula As Object,
                                               ByRef tempSheet As Microsoft.Office.Interop.Excel.Worksheet) As Object
        Dim src As Microsoft.Office.Interop.Excel.Range
        Dim xl As Microsoft.Office.Interop.Excel.Application = cell.Application
        Dim events As Boolean = xl.EnableEvents
        If events Then xl.EnableEvents = False
        Try
            Dim sheet As Object
            If tempSheet Is Nothing Then
                sheet = xl.ActiveSheet
                Try
                    Dim sh As Microsoft.Office.Interop.Excel.Worksheet = CType(cell.Parent, Microsoft.Office.Interop.Excel.Worksheet)
                    tempSheet = CType(CType(sh.Parent, Microsoft.Office.Interop.Excel.Workbook).Worksheets.Add(, , , Microsoft.Office.Interop.Excel.XlSheetType.xlWorksheet), Microsoft.Office.Interop.Excel.Worksheet)
                    ' Adding the worksheet activated it, so the previous sheet is reactivated. The
                    ' call is late-bound because ActiveSheet is typed Object.
                    CallByName(sheet, "Activate", CallType.Method)
                Catch ex As System.Runtime.InteropServices.COMException
                    ' If no temp sheet can be added, the formula is returned unconverted; Finally
                    ' still restores events.
                    Return formula
                End Try
            End If
            ' The original cell's address is used on the temp sheet, so relative references are
            ' read from the same position.
            src = tempSheet.Range(cell.Address())
            ' Local notations are tried before standard ones. Whichever is accepted, reading
            ' .Formula returns standard A1 notation.
            For i As Integer = 0 To 4
                Try
                    Select Case i
                        Case 0 : src.FormulaLocal = formula
                        Case 1 : src.FormulaR1C1Local = formula
                        Case 2 : src.Formula = formula
                        Case 3 : src.FormulaR1C1 = formula
                        Case Else
                            Return formula
                    End Select
                    formula = src.Formula   ' formula in standard locale
                    ' Cleared so later calls find the temp sheet empty.
                    src.ClearContents()
                    Return formula
                Catch ex As System.Runtime.InteropServices.COMException
                    ' try again
                End Try
            Next
        Finally
            If events Then xl.EnableEvents = events
        End Try
        Return formula
    End Function

    ''' <summary>Saves the formatting data from a pivot table to the save array</summary>
    ''' <param name="pt">The pivot table object</param>
    ''' <param name="setName">The name of the format set</param>
    ''' <param name="dataSheetName">The data sheet name </param>
    Friend Shared Sub SaveFormat(ByVal pt As Microsoft.Office.Interop.Excel.PivotTable,
                                 ByVal setName As String, ByVal dataSheetName As String)
        Dim xl As Microsoft.Office.Interop.Excel.Application = pt.Application
        Dim ws As Microsoft.Office.Interop.Excel.Worksheet = CType(pt.Parent, Microsoft.Office.Interop.Excel.Worksheet)
        Dim wb As Microsoft.Office.Interop.Excel.Workbook = CType(ws.Parent, Microsoft.Office.Interop.Excel.Workbook)
        Dim isOLAP As Boolean = pt.PivotCache().OLAP
        Dim sht As Object = xl.ActiveSheet
        Dim rng As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim events As Boolean = xl.EnableEvents
        If isOLAP Then
            ' For an OLAP pivot table, some field settings cannot be read if the worksheet is not active.
            If Not ReferenceEquals(sht, ws) Then
                If events Then xl.EnableEvents = False  ' Activate should not change selection
                ws.Activate()
                If events Then xl.EnableEvents = events
            End If
            ' Taken after activation, so this is the selection on the pivot table's sheet.
            rng = CType(xl.Selection, Microsoft.Office.Interop.Excel.Range)    ' save selection in OLAP pivot table
        End If
        Store.ResetSaveArray(CType(pt.PivotFields(), Microsoft.Office.Interop.Excel.PivotFields).Count * 100)
        ' TableStyle2 returns Excel 2003- pivotstyles in Excel 2007+
        Store.AddSaveValue("", "TableStyle2.Name", If(TypeOf pt.TableStyle2 Is String, pt.TableStyle2, CallByName(pt.TableStyle2, "Name", CallType.Get)))
        Store.AddSaveValue("", "LayoutRowDefault", pt.LayoutRowDefault)
        Store.SaveObjectProperties(pt, "", "", Properties.PivotTableBase, True)
        If isOLAP Then
            Store.SaveObjectProperties(pt, "", "", Properties.PivotTableOLAP, True)
        Else
            Store.SaveObjectProperties(pt, "", "", Properties.PivotTable, True)
        End If
        ' first, save group values
        Dim shTemp As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        SaveFormatGroupFields(pt)
        SaveFormatPageFields(pt, isOLAP)
        SaveFormatRowFields(pt, isOLAP)
        SaveFormatColumnFields(pt, isOLAP)
        SaveFormatDataFields(pt, isOLAP, shTemp)
        SaveFormatHiddenColumns(pt)
        SaveFormatHiddenRows(pt)

        ' restore the selection and the active sheet
        If isOLAP Then
            If events Then xl.EnableEvents = False  ' Activate should not change selection
            ' Selection is restored while the pivot sheet is still active, before switching back.
            rng.Select()    ' restore selection in OLAP pivot table
            If Not ReferenceEquals(sht, ws) Then CallByName(sht, "Activate", CallType.Method)
            If events Then xl.EnableEvents = events
        End If
        ' if a temp sheet was created, delete it
        Dim dispAlerts As Boolean = xl.DisplayAlerts
        ' DisplayAlerts is off so deleting the temp sheet raises no confirmation prompt.
        If shTemp IsNot Nothing Then
            If dispAlerts Then xl.DisplayAlerts = False
            If events Then xl.EnableEvents = False
            Try
                shTemp.Delete()
            Finally
                If events Then xl.EnableEvents = events
                If dispAlerts Then xl.DisplayAlerts = dispAlerts
            End Try
        End If

        ' Written after the temp sheet has been removed.
        Store.SaveSaveArray(wb, setName, dataSheetName)
    End Sub

    Private Shared Sub SaveFormatGroupFields(ByVal pt As Microsoft.Office.Interop.Excel.PivotTable)
        Dim fldName As String
        Dim groupList As New List(Of GroupParameters)
        GroupParameters.CalculateGroupFields(pt, groupList)
        For Each g As GroupParameters In groupList
            fldName = g.PivotField.Caption
            ' Start and End data might be stored here, but are locale-bound.
            Store.AddSaveValue(fldName, "GroupPeriod", g.GroupPeriod)
            Store.AddSaveValue(fldName, "GroupParent", g.GroupParent)
            ' GroupBy is stored only when positive.
            If g.GroupBy > 0 Then
                Store.AddSaveValue(fldName, "GroupBy", g.GroupBy)
            End If
        Next
    End Sub

    ''' <summary>Save the format of each page field in a pivot table</summary>
    ''' <param name="pt">The pivot table object</param>
    ''' <param name="isOLAP">Indicates whether the pivot table has an underlying OLAP (true) or regular Excel (false) data source</param>
    Private Shared Sub SaveFormatPageFields(ByVal pt As Microsoft.Office.Interop.Excel.PivotTable, ByVal isOLAP As Boolean)
        Dim fldName As String
        For Each fld As Microsoft.Office.Interop.Excel.PivotField In CType(pt.PageFields(), Microsoft.Office.Interop.Excel.PivotFields)
            fldName = fld.Caption
            Store.SaveObjectProperties(fld, fldName, "", Properties.PivotFieldPageBase, True)
            If isOLAP Then
                Store.SaveObjectProperties(fld.CubeField, fldName, "CubeField.", Properties.CubeFieldPage, True)
            Else
                Store.SaveObjectProperties(fld, fldName, "", Properties.PivotFieldPage, True)
            End If
            Store.SaveObjectProperties(fld, fldName, "", Properties.PivotFieldDrag, True)
            SavePivotFieldItems(fld, fldName, isOLAP)
        Next
    End Sub

    Private Shared Sub SaveFormatRowFields(ByVal pt As Microsoft.Office.Interop.Excel.PivotTable, ByVal isOLAP As Boolean)
        Dim fldName As String
        For Each fld As Microsoft.Office.Interop.Excel.PivotField In CType(pt.RowFields(), Microsoft.Office.Interop.Excel.PivotFields)
            fldName = fld.Caption
            Store.SaveObjectProperties(fld, fldName, "", Properties.PivotFieldAxisBase, True)
            If isOLAP Then
                Store.SaveObjectProperties(fld.CubeField, fldName, "CubeField.", Properties.CubeFieldAxis, True)
            Else
                Store.SaveObjectProperties(fld, fldName, "", Properties.PivotFieldAxis, True)
            End If
            Store.SaveObjectProperties(fld, fldName, "", Properties.PivotFieldRow, True)
            Store.SaveObjectProperties(fld, fldName, "", Properties.PivotFieldAuto, True)
            Store.SaveObjectProperties(fld, fldName, "", Properties.PivotFieldDrag, True)
            ' Only the first cell of the field's data range is saved.
            Store.SaveObjectProperties(CType(fld.DataRange.Cells(1, 1), Microsoft.Office.Interop.Excel.Range),
                                 fldName, "", Properties.PivotFieldRowRange)
            SavePivotFieldItems(fld, fldName, isOLAP)
        Next
    End Sub

    ''' <summary>Stores column field format settings for a pivot table</summary>
    ''' <param name="pt">The pivot table object</param>
    ''' <param name="isOLAP">Indicates whether the pivot table has an underlying OLAP (true) or regular Excel (false) data source</param>
    Private Shared Sub SaveFormatColumnFields(ByVal pt As Microsoft.Office.Interop.Excel.PivotTable, ByVal isOLAP As Boolean)
        Dim aPF As Microsoft.Office.Interop.Excel.PivotField = pt.DataPivotField
        ' With no data pivot field the name is Nothing, and no column field is skipped.
        Dim dataFieldName As String = If(aPF Is Nothing, Nothing, aPF.Name)
        Dim fldName As String
        For Each fld As Microsoft.Office.Interop.Excel.PivotField In CType(pt.ColumnFields(), Microsoft.Office.Interop.Excel.PivotFields)
            ' save everything but the current data pivot field. That one is dealt with by SaveFormatDataFields
            If Not String.Equals(fld.Name, dataFieldName, StringComparison.Ordinal) Then
                fldName = fld.Caption
                Store.SaveObjectProperties(fld, fldName, "", Properties.PivotFieldAxisBase, True)
                If isOLAP Then
                    Store.SaveObjectProperties(fld.CubeField, fldName, "CubeField.", Properties.CubeFieldAxis, True)
                Else
                    Store.SaveObjectProperties(fld, fldName, "", Properties.PivotFieldAxis, True)
                End If
                Store.SaveObjectProperties(fld, fldName, "", Properties.PivotFieldAuto, True)
                Store.SaveObjectProperties(fld, fldName, "", Properties.PivotFieldDrag, True)
                Store.SaveObjectProperties(CType(fld.DataRange.Cells(1, 1), Microsoft.Office.Interop.Excel.Range),
                                     fldName, "", Properties.PivotFieldColumnRange)
                SavePivotFieldItems(fld, fldName, isOLAP)
            End If
        Next
    End Sub

    Private Shared Sub SaveFormatDataFields(ByVal pt As Microsoft.Office.Interop.Excel.PivotTable, ByVal isOLAP As Boolean,
                                                ByRef tempSheet As Microsoft.Office.Interop.Excel.Worksheet)
        Dim xl As Microsoft.Office.Interop.Excel.Application = pt.Application
        Dim fldName As String
        Dim multiDat As Boolean = CType(pt.DataFields(), Microsoft.Office.Interop.Excel.PivotFields).Count > 1
        For Each fld As Microsoft.Office.Interop.Excel.PivotField In CType(pt.DataFields(), Microsoft.Office.Interop.Excel.PivotFields)
            ' For OLAP, measures with a negative position are skipped entirely.
            If Not isOLAP OrElse CInt(fld.Position) >= 0 Then ' position < 0: ill-defined measure! Ignore!!
                fldName = fld.Caption()
                Store.SaveObjectProperties(fld, fldName, "", Properties.PivotFieldDataBase, True)
                If isOLAP Then
                    Store.SaveObjectProperties(fld.CubeField, fldName, "CubeField.", Properties.CubeFieldData, True)
                Else
                    Store.SaveObjectProperties(fld, fldName, "", Properties.PivotFieldData, True)
                End If
                SavePivotDataField(fld, fldName, isOLAP)
                Store.SaveObjectProperties(CType(fld.DataRange.Cells(1, 1), Microsoft.Office.Interop.Excel.Range), fldName, "", Properties.PivotFieldDataRange)
                ' Label alignment is saved only when there is more than one data field.
                If multiDat Then
                    Store.SaveObjectProperties(fld.LabelRange.Cells(1, 1), fldName, "", {"HorizontalAlignment"})
                End If
                ' save the conditional formats whose applied range covers exactly the data range of this field
                Dim dataRange As Microsoft.Office.Interop.Excel.Range = fld.DataRange
                Dim bareAddress As String = dataRange.Address(, , Microsoft.Office.Interop.Excel.XlReferenceStyle.xlA1)
                Dim cfIndex As Integer = 0
                With dataRange.FormatConditions
                    For i As Integer = 1 To .Count
                        Dim formatCondition As Object = .Item(i)
                        ' FormatConditions.Item returns different condition types, so AppliesTo is
                        ' read late-bound.
                        Dim appliesTo As Microsoft.Office.Interop.Excel.Range = CType(CallByName(formatCondition, "AppliesTo", CallType.Get), Microsoft.Office.Interop.Excel.Range)
                        Dim andRange As Microsoft.Office.Interop.Excel.Range = xl.Intersect(dataRange, appliesTo)
                        ' Intersect gives Nothing for disjoint ranges. A condition passes only if
                        ' its intersection equals the whole data range, so one covering just part
                        ' of the range is skipped.
                        If andRange IsNot Nothing AndAlso bareAddress = andRange.Address(, , Microsoft.Office.Interop.Excel.XlReferenceStyle.xlA1) Then
                            ' cfIndex counts saved conditions only, not i. If conditions 1 and 3
                            ' match, they are stored as FormatConditions(1) and
                            ' FormatConditions(2).
                            cfIndex += 1
                            ' InvariantCulture keeps the key text independent of the user's
                            ' locale.
                            Dim bareObject As String = String.Format(CultureInfo.InvariantCulture, "FormatConditions({0}).", cfIndex)
                            ' tempSheet goes back ByRef so SaveFormat can delete a sheet created
                            ' here.
                            SaveFormatCondition(formatCondition, fldName, bareObject, tempSheet)
                        End If
                    Next
                End With
            End If
        Next
    End Sub

End Class
End Namespace
