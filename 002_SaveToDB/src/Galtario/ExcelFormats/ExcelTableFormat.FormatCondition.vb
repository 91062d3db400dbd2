' Saves Excel conditional formatting rules into the shared Store and rebuilds them from it. Every
' key is columnName & propParent & a property path, such as "Formula1" or
' "ColorScaleCriteria(2).Type". SaveFormatCondition writes the common properties for every rule,
' then the keys for the rule's type. LoadFormatCondition reads the same keys, creates a rule of
' that type on a target range, and then applies cell formatting and StopIfTrue through the two
' helper subs. A key name changed on one side must be changed on the other, or loading silently
' falls back to defaults or skips the rule.
Imports System.Globalization
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Galtario.Core.LocalizationManager
Imports Microsoft.Office.Interop.Excel
Imports Excel = Microsoft.Office.Interop.Excel
Imports VB = Microsoft.VisualBasic

Namespace Galtario.ExcelFormats
Partial Friend NotInheritable Class ExcelTableFormat
  ''' <summary>
  ''' Used in place of a stored number format of "General" when loading. The shown code only reads
  ''' it, so it must be assigned before any rule is loaded.
  ''' </summary>
  Private Shared GeneralNumberFormatLocal As String

  ''' <summary>
  ''' Copies stored number format, font, interior and border settings onto a rule object that was
  ''' just created. Each sub-object gets its own extended prefix, so font keys read as columnName
  ''' &amp; propParent &amp; "Font.".
  ''' </summary>
  Private Shared Sub LoadFormatConditionCellProperties(fcObj As Object, columnName As String, propParent As String)
    ' On Error Resume Next
    Dim numberFormat As String
    numberFormat = Store.GetStringProperty(columnName & propParent & "NumberFormat")
    ' A missing or empty stored format leaves the rule's own format untouched.
    If Not String.IsNullOrEmpty(numberFormat) Then
      ' The stored invariant name "General" is swapped for the locale-specific name held in
      ' GeneralNumberFormatLocal.
      If numberFormat = "General" Then
        numberFormat = GeneralNumberFormatLocal
      End If
      Store.SetObjectProperty(fcObj, "NumberFormat", numberFormat)
    End If
    Dim fontObj As Object
    ' Font, Interior and Borders are fetched late-bound, so any rule object exposing these members
    ' can be passed in as Object.
    fontObj = CallByName(fcObj, "Font", CallType.Get)
    LoadFontProperties(fontObj, columnName, propParent & "Font.")
    Dim InteriorObj As Object
    InteriorObj = CallByName(fcObj, "Interior", CallType.Get)
    LoadInteriorProperties(InteriorObj, columnName, propParent & "Interior.")
    Dim borderObj As Object
    ' One border is loaded per index in FormatConditionBorders. For b = 5 the prefix becomes
    ' propParent & "Border5.", and InvariantCulture keeps that digit text the same on every
    ' locale.
    For Each b As Integer In FormatConditionBorders
      borderObj = CallByName(fcObj, "Borders", CallType.Get, b)
      Dim bpr As String
      bpr = propParent & String.Format(Globalization.CultureInfo.InvariantCulture, "Border{0}.", b)
      LoadBorderProperties(borderObj, columnName, bpr)
    Next
  End Sub

  ''' <summary>
  ''' Saves one rule under columnName and propParent. tempSheet is only handed on to
  ''' PrepareSaveFormula for expression rules.
  ''' </summary>
  Private Shared Sub SaveFormatCondition(fcObj As Object, columnName As String, propParent As String, ByRef tempSheet As Worksheet)
    ' On Error Resume Next
    Dim fcType As XlFormatConditionType
    ' The common properties are written first for every type, so the load side can read them
    ' whatever branch runs below.
    Store.SaveObjectProperties(fcObj, columnName, propParent, FormatConditionsCommonProperties)
    fcType = CType(CallByName(fcObj, "Type", CallType.Get), XlFormatConditionType)
    ' Each branch writes exactly the keys its counterpart in LoadFormatCondition reads. A type not
    ' listed here saves only the common properties.
    Select Case fcType
      Case XlFormatConditionType.xlBlanksCondition, _
           XlFormatConditionType.xlNoBlanksCondition, _
           XlFormatConditionType.xlErrorsCondition, _
           XlFormatConditionType.xlNoErrorsCondition
        SaveFormatConditionCellProperties(fcObj, columnName, propParent)
      Case XlFormatConditionType.xlCellValue
        Store.SaveObjectProperties(fcObj, columnName, propParent, {"Formula1", "Operator"})
        SaveFormatConditionCellProperties(fcObj, columnName, propParent)
      Case XlFormatConditionType.xlTextString
        Store.SaveObjectProperties(fcObj, columnName, propParent, {"Text", "TextOperator"})
        SaveFormatConditionCellProperties(fcObj, columnName, propParent)
      Case XlFormatConditionType.xlTimePeriod
        Store.SaveObjectProperties(fcObj, columnName, propParent, {"DateOperator"})
        SaveFormatConditionCellProperties(fcObj, columnName, propParent)
      ' An expression formula is not stored as read. PrepareSaveFormula first converts it against
      ' the top-left cell of the rule's AppliesTo range.
      Case XlFormatConditionType.xlExpression
        Dim formula As Object = CallByName(fcObj, "Formula1", CallType.Get)
        Dim fcRange As Excel.Range
        fcRange = CallByName(fcObj, "AppliesTo", CallType.Get)
        formula = PrepareSaveFormula(fcRange.Cells(1, 1), formula, tempSheet)
        Store.AddSaveValue(columnName, propParent & "Formula1", formula)
        SaveFormatConditionCellProperties(fcObj, columnName, propParent)
      Case XlFormatConditionType.xlAboveAverageCondition
        Store.SaveObjectProperties(fcObj, columnName, propParent, AboveAverageProperties)
        SaveFormatConditionCellProperties(fcObj, columnName, propParent)
      ' The color scale, data bar and icon set branches save no cell formatting.
      Case XlFormatConditionType.xlColorScale
        Dim colorScales As ColorScaleCriteria
        colorScales = CallByName(fcObj, "ColorScaleCriteria", CallType.Get)
        ' Criteria are 1-based and stored under "ColorScaleCriteria(i).". The load side checks
        ' whether index 3 exists to choose between a two-color and a three-color scale.
        For i As Integer = 1 To colorScales.Count
          Dim colorScale As ColorScaleCriterion
          colorScale = colorScales(i)
          Store.SaveObjectProperties(colorScale, columnName, propParent & String.Format(Globalization.CultureInfo.InvariantCulture, "ColorScaleCriteria({0}).", i), ColorScaleProperties)
          Dim clr As Object = Nothing
          clr = CallByName(colorScale, "FormatColor", CallType.Get)
          SaveColorProperties(clr, columnName, propParent & String.Format(Globalization.CultureInfo.InvariantCulture, "ColorScaleCriteria({0}).FormatColor.", i), Nothing)
        Next
      Case XlFormatConditionType.xlDatabar
        SaveFormatConditionDataBar(fcObj, columnName, propParent)
      Case XlFormatConditionType.xlIconSets
        Store.SaveObjectProperties(fcObj, columnName, propParent, IconSetProperties)
        ' The icon set is stored by its ID. Loading looks it up again in the workbook's IconSets
        ' collection.
        Store.AddSaveValue(columnName, propParent & "IconSet.ID", CType(CType(fcObj, IconSetCondition).IconSet, IconSet).ID)
        Dim ics As IconCriteria
        ics = CallByName(fcObj, "IconCriteria", CallType.Get)
        ' Each criterion is saved under its own index. The load side reads indexes 1 to 5 and
        ' skips any that are missing.
        For i As Integer = 1 To ics.Count
          Dim ic As IconCriterion
          ic = ics(i)
          Store.SaveObjectProperties(ic, columnName, propParent & String.Format(Globalization.CultureInfo.InvariantCulture, "IconCriteria({0}).", i), IconCriteriaProperties)
        Next
      Case XlFormatConditionType.xlTop10
        Store.SaveObjectProperties(fcObj, columnName, propParent, Top10Properties)
        SaveFormatConditionCellProperties(fcObj, columnName, propParent)
      Case XlFormatConditionType.xlUniqueValues
        Store.SaveObjectProperties(fcObj, columnName, propParent, UniqueValuesProperties)
        SaveFormatConditionCellProperties(fcObj, columnName, propParent)
    End Select
  End Sub

  ''' <summary>
  ''' Creates one rule of type fcType on fcRange from stored keys and returns it. It returns Nothing
  ''' for an unlisted type, for a cell-value or expression rule whose formula is missing, or after a
  ''' caught failure. The two address dictionaries only affect expression formulas.
  ''' </summary>
  Private Shared Function LoadFormatCondition(fcType As Object, fcRange As Excel.Range, _
                                              columnName As String, propParent As String, _
                                              ByRef tempSheet As Worksheet, errors As System.Text.StringBuilder, _
                                              srcAddressColumns As Dictionary(Of String, Integer), newAddressColumns As Dictionary(Of String, Integer)) As Object
    Dim result As Object = Nothing
    Dim v1, v2 As Object
    Dim ex As String = Nothing
    Try
      ' fcType stays an Object and is passed unchanged to FormatConditions.Add.
      Select Case CType(fcType, XlFormatConditionType)
        Case XlFormatConditionType.xlBlanksCondition, _
             XlFormatConditionType.xlNoBlanksCondition, _
             XlFormatConditionType.xlErrorsCondition, _
             XlFormatConditionType.xlNoErrorsCondition
          result = fcRange.FormatConditions.Add(fcType)
          LoadFormatConditionCellProperties(result, columnName, propParent)
          SetFormatConditionStopIfTrue(result, columnName, propParent)
        Case XlFormatConditionType.xlCellValue
          v1 = Store.GetProperty(columnName & propParent & "Formula1")
          v2 = CInt(Store.GetProperty(columnName & propParent & "Operator"))
          If v1 IsNot Nothing AndAlso v2 IsNot Nothing Then
            ' Add takes Type, Operator and Formula1 in that order, so v2 (the operator) goes
            ' before v1 (the formula).
            result = fcRange.FormatConditions.Add(fcType, v2, v1)
            LoadFormatConditionCellProperties(result, columnName, propParent)
            SetFormatConditionStopIfTrue(result, columnName, propParent)
          End If
        Case XlFormatConditionType.xlExpression
          Dim fc As String = Store.GetStringProperty(columnName & propParent & "Formula1")
          If Not String.IsNullOrEmpty(fc) Then
            ' Column references are first remapped from the saved column layout to the new one.
            ' The formula is then adapted to fcRange, relative to the column's saved "_Address".
            fc = ShiftFormulaColumns(fc, srcAddressColumns, newAddressColumns)
            fc = AdaptFormatConditionFormula(fcRange, fc, Store.GetStringProperty(columnName & "_Address"), tempSheet)
            ' Excel reads relative references in an expression rule against the active cell, so
            ' fcRange is selected before Add to make its first cell active.
            fcRange.Select()
            result = fcRange.FormatConditions.Add(fcType, , fc)
            LoadFormatConditionCellProperties(result, columnName, propParent)
            SetFormatConditionStopIfTrue(result, columnName, propParent)
          End If
        Case XlFormatConditionType.xlTextString
          v1 = Store.GetProperty(columnName & propParent & "Text")
          v2 = CInt(Store.GetProperty(columnName & propParent & "TextOperator"))
          ' In Add's positional list the text comes fifth and TextOperator sixth; DateOperator
          ' below is seventh.
          result = fcRange.FormatConditions.Add(fcType, , , , v1, v2)
          LoadFormatConditionCellProperties(result, columnName, propParent)
          SetFormatConditionStopIfTrue(result, columnName, propParent)
        Case XlFormatConditionType.xlTimePeriod
          v2 = CInt(Store.GetProperty(columnName & propParent & "DateOperator"))
          result = fcRange.FormatConditions.Add(fcType, , , , , , v2)
          LoadFormatConditionCellProperties(result, columnName, propParent)
          SetFormatConditionStopIfTrue(result, columnName, propParent)
        Case XlFormatConditionType.xlAboveAverageCondition
          ' AddAboveAverage creates a rule with default settings, which the stored properties then
          ' overwrite.
          result = fcRange.FormatConditions.AddAboveAverage()
          Store.LoadObjectProperties(result, columnName, propParent, AboveAverageProperties)
          LoadFormatConditionCellProperties(result, columnName, propParent)
          SetFormatConditionStopIfTrue(result, columnName, propParent)
        Case XlFormatConditionType.xlColorScale
          ' The scale size is inferred from the keys. A saved two-color scale has no
          ' "ColorScaleCriteria(3).Type", so v1 becomes 2 and AddColorScale(2) is called;
          ' otherwise 3 is used.
          v1 = Store.GetProperty(columnName & propParent & "ColorScaleCriteria(3).Type")
          If IsNothing(v1) Then
            v1 = 2
          Else
            v1 = 3
          End If
          result = fcRange.FormatConditions.AddColorScale(v1)
          Dim colorScales As ColorScaleCriteria
          colorScales = CallByName(result, "ColorScaleCriteria", CallType.Get)
          ' The loop runs over the criteria Excel created, so only the indexes that exist on the
          ' new scale are read from the Store.
          For i As Integer = 1 To colorScales.Count
            Dim colorScale As ColorScaleCriterion
            colorScale = CallByName(colorScales, "Item", CallType.Get, i)
            Store.LoadObjectProperties(colorScale, columnName, propParent & String.Format(Globalization.CultureInfo.InvariantCulture, "ColorScaleCriteria({0}).", i), ColorScaleProperties)
            LoadColorProperties(CallByName(colorScale, "FormatColor", CallType.Get), columnName, propParent & String.Format(Globalization.CultureInfo.InvariantCulture, "ColorScaleCriteria({0}).FormatColor.", i))
          Next
        Case XlFormatConditionType.xlDatabar
          ' Data bar details are applied by LoadFormatConditionDataBar. The color scale, data bar
          ' and icon set branches do not call SetFormatConditionStopIfTrue.
          result = fcRange.FormatConditions.AddDatabar()
          LoadFormatConditionDataBar(result, columnName, propParent)
        Case XlFormatConditionType.xlIconSets
          result = fcRange.FormatConditions.AddIconSetCondition()
          Dim sis As IconSetCondition = result
          sis.IconSet = CType(fcRange.Worksheet.Parent, Workbook).IconSets(CInt(Store.GetProperty(columnName & propParent & "IconSet.ID")))
          v1 = Store.GetProperty(columnName & propParent & "PercentileValues")
          ' PercentileValues is applied only when it was stored as a Boolean; otherwise Excel's
          ' default is kept.
          If v1 IsNot Nothing AndAlso TypeOf v1 Is Boolean Then
            sis.PercentileValues = CBool(v1)
          End If
          sis.ShowIconOnly = Store.GetBooleanProperty(columnName & propParent & "ShowIconOnly")
          sis.ReverseOrder = Store.GetBooleanProperty(columnName & propParent & "ReverseOrder")
          ' Indexes are fixed at 1 to 5. Any key missing for an index leaves that part of the
          ' criterion as Excel created it.
          For i As Integer = 1 To 5
            v1 = Store.GetProperty(columnName & propParent & "IconCriteria(" & CStr(i) & ").Icon")
            If v1 IsNot Nothing Then
              sis.IconCriteria.Item(i).Icon = CInt(v1)
            End If
            v2 = Store.GetProperty(columnName & propParent & "IconCriteria(" & CStr(i) & ").Operator")
            If v2 IsNot Nothing Then
              v1 = Store.GetProperty(columnName & propParent & "IconCriteria(" & CStr(i) & ").Type")
              ' When an operator is stored, criterion 1 never has its Type or Value set. For the
              ' other criteria a missing Type falls back to a number and a missing Value to 0, and
              ' the Operator is assigned only after both.
              If i <> 1 Then
                If v1 Is Nothing Then
                  sis.IconCriteria(i).Type = XlConditionValueTypes.xlConditionValueNumber
                Else
                  sis.IconCriteria(i).Type = CType(v1, XlConditionValueTypes)
                End If
              End If
              v1 = Store.GetProperty(columnName & propParent & "IconCriteria(" & CStr(i) & ").Value")
              If i <> 1 Then
                If v1 Is Nothing Then
                  sis.IconCriteria(i).Value = 0
                Else
                  sis.IconCriteria(i).Value = v1
                End If
              End If
              sis.IconCriteria.Item(i).Operator = CInt(v2)
            Else
              ' With no stored operator, only a stored Type and Value are applied.
              v1 = Store.GetProperty(columnName & propParent & "IconCriteria(" & CStr(i) & ").Type")
              If v1 IsNot Nothing Then
                sis.IconCriteria.Item(i).Type = CType(v1, XlConditionValueTypes)
              End If
              v1 = Store.GetProperty(columnName & propParent & "IconCriteria(" & CStr(i) & ").Value")
              If v1 IsNot Nothing Then
                sis.IconCriteria.Item(i).Value = v1
              End If
            End If
          Next
        Case XlFormatConditionType.xlTop10
          result = fcRange.FormatConditions.AddTop10()
          Store.LoadObjectProperties(result, columnName, propParent, Top10Properties)
          LoadFormatConditionCellProperties(result, columnName, propParent)
          SetFormatConditionStopIfTrue(result, columnName, propParent)
        Case XlFormatConditionType.xlUniqueValues
          result = fcRange.FormatConditions.AddUniqueValues()
          Store.LoadObjectProperties(result, columnName, propParent, UniqueValuesProperties)
          LoadFormatConditionCellProperties(result, columnName, propParent)
          SetFormatConditionStopIfTrue(result, columnName, propParent)
        ' An unlisted type returns Nothing without adding anything to errors.
        Case Else
          Return Nothing
      End Select
      Return result
    Catch ex1 As COMException
      ex = ex1.Message
    Catch ex2 As TargetInvocationException
      ex = ex2.Message
    Catch ex3 As ArgumentException
      ex = ex3.Message
    End Try
    ' The template goes through GetString with vbCrLf as {0}, so column, type and message each
    ' land on their own line in the accumulated error report.
    errors.AppendLine(GetString("Column: {1}{0}Type: {2}{0}Error: {3}", vbCrLf, columnName, fcType.ToString, ex))
    Return Nothing
  End Function

  ''' <summary>
  ''' StopIfTrue is set only when a Boolean was stored. A missing or non-Boolean value leaves the
  ''' rule's current setting unchanged.
  ''' </summary>
  Private Shared Sub SetFormatConditionStopIfTrue(fcObj As Object, columnName As String, propParent As String)
    Dim v As Object
    v = Store.GetProperty(columnName & propParent & "StopIfTrue")
    If v Is Nothing OrElse Not TypeOf v Is Boolean Then
      Return
    End If
    CallByName(fcObj, "StopIfTrue", CallType.Let, CBool(v))
  End Sub
End Class
End Namespace
