' Stand-in for Excel's primary interop assembly: the enumerations the add-in uses, with the members it names and their values.

Namespace Microsoft.Office.Interop.Excel

    Public Enum XlApplicationInternational
        xlListSeparator = 5
        xlColumnSeparator = 14
        xlDecimalSeparator = 3
        xlThousandsSeparator = 4
        xlRowSeparator = 15
    End Enum

    ''' <summary>
    ''' The PIA enumeration also has xlFilterAutomaticFontColor = 13, which this stub leaves out, so
    ''' its values skip from 12 to 14.
    ''' </summary>
    Public Enum XlAutoFilterOperator
        xlAnd = 1
        xlTop10Items = 3
        xlBottom10Items = 4
        xlTop10Percent = 5
        xlBottom10Percent = 6
        xlFilterValues = 7
        xlFilterCellColor = 8
        xlFilterFontColor = 9
        xlFilterIcon = 10
        xlFilterDynamic = 11
        xlFilterNoFill = 12
        xlFilterNoIcon = 14
        xlOr = 2
    End Enum

    ''' <summary>
    ''' Only the four edges are declared here, while the PIA also has the diagonal (5, 6) and inside
    ''' (11, 12) border indexes; the stub's Borders enumerates exactly these four values, 7 to 10.
    ''' </summary>
    Public Enum XlBordersIndex
        xlEdgeLeft = 7
        xlEdgeRight = 10
        xlEdgeTop = 8
        xlEdgeBottom = 9
    End Enum

    Public Enum XlCellType
        xlCellTypeAllValidation = -4174
        xlCellTypeVisible = 12
    End Enum

    Public Enum XlCmdType
        xlCmdSql = 2
        xlCmdTable = 3
    End Enum

    Public Enum XlColorIndex
        xlColorIndexNone = -4142
        xlColorIndexAutomatic = -4105
    End Enum

    ''' <summary>
    ''' Only the number type is declared here, while the PIA also has the other criterion types,
    ''' such as lowest value, highest value, percent, formula and percentile.
    ''' </summary>
    Public Enum XlConditionValueTypes
        xlConditionValueNumber = 0
    End Enum

    Public Enum XlConsolidationFunction
        xlSum = -4157
    End Enum

    Public Enum XlCutCopyMode
        xlCut = 2
        xlCopy = 1
    End Enum

    Public Enum XlDVAlertStyle
        xlValidAlertStop = 1
    End Enum

    Public Enum XlDVType
        xlValidateInputOnly = 0
        xlValidateWholeNumber = 1
        xlValidateDecimal = 2
        xlValidateList = 3
        xlValidateDate = 4
        xlValidateTime = 5
        xlValidateTextLength = 6
    End Enum

    Public Enum XlDataBarBorderType
        xlDataBarBorderNone = 0
        xlDataBarBorderSolid = 1
    End Enum

    Public Enum XlDeleteShiftDirection
        xlShiftUp = -4162
        xlShiftToLeft = -4159
    End Enum

    Public Enum XlDirection
        xlUp = -4162
        xlDown = -4121
    End Enum

    Public Enum XlFindLookIn
        xlValues = -4163
        xlFormulas = -4123
    End Enum

    Public Enum XlFormControl
        xlDropDown = 2
    End Enum

    Public Enum XlFormatConditionOperator
        xlBetween = 1
        xlNotBetween = 2
        xlEqual = 3
        xlNotEqual = 4
        xlGreater = 5
        xlLessEqual = 8
    End Enum

    Public Enum XlFormatConditionType
        xlCellValue = 1
        xlExpression = 2
        xlColorScale = 3
        xlDatabar = 4
        xlTop10 = 5
        xlIconSets = 6
        xlUniqueValues = 8
        xlTextString = 9
        xlBlanksCondition = 10
        xlTimePeriod = 11
        xlAboveAverageCondition = 12
        xlNoBlanksCondition = 13
        xlErrorsCondition = 16
        xlNoErrorsCondition = 17
    End Enum

    Public Enum XlIcon
        xlIconNoCellIcon = -1
    End Enum

    Public Enum XlIconSet
        xl3Arrows = 1
    End Enum

    Public Enum XlInsertFormatOrigin
        xlFormatFromLeftOrAbove = 0
    End Enum

    Public Enum XlInsertShiftDirection
        xlShiftDown = -4121
        xlShiftToRight = -4161
    End Enum

    Public Enum XlLayoutRowType
        xlCompactRow = 0
        xlTabularRow = 1
        xlOutlineRow = 2
    End Enum

    Public Enum XlLineStyle
        xlLineStyleNone = -4142
    End Enum

    Public Enum XlListObjectSourceType
        xlSrcExternal = 0
        xlSrcRange = 1
        xlSrcQuery = 3
    End Enum

    Public Enum XlLookAt
        xlWhole = 1
        xlPart = 2
    End Enum

    Public Enum XlMousePointer
        xlDefault = -4143
        xlWait = 2
    End Enum

    Public Enum XlPasteSpecialOperation
        xlPasteSpecialOperationNone = -4142
    End Enum

    Public Enum XlPasteType
        xlPasteValuesAndNumberFormats = 12
        xlPasteAll = -4104
        xlPasteValues = -4163
        xlPasteFormats = -4122
    End Enum

    Public Enum XlPattern
        xlPatternNone = -4142
    End Enum

    Public Enum XlPivotCellType
        xlPivotCellValue = 0
        xlPivotCellPivotItem = 1
        xlPivotCellGrandTotal = 3
        xlPivotCellDataField = 4
        xlPivotCellPivotField = 5
    End Enum

    Public Enum XlPivotFieldCalculation
        xlNoAdditionalCalculation = -4143
        xlDifferenceFrom = 2
        xlPercentOf = 3
        xlPercentDifferenceFrom = 4
        xlRunningTotal = 5
        xlPercentOfRow = 6
        xlPercentOfColumn = 7
        xlPercentOfTotal = 8
        xlIndex = 9
        xlPercentOfParentRow = 10
        xlPercentOfParentColumn = 11
        xlPercentOfParent = 12
        xlPercentRunningTotal = 13
        xlRankAscending = 14
        xlRankDecending = 15
    End Enum

    Public Enum XlPivotFieldOrientation
        xlHidden = 0
        xlRowField = 1
        xlColumnField = 2
        xlPageField = 3
        xlDataField = 4
    End Enum

    Public Enum XlPivotTableSourceType
        xlDatabase = 1
        xlExternal = 2
        xlConsolidation = 3
        xlScenario = 4
    End Enum

    Public Enum XlQueryType
        xlODBCQuery = 1
        xlOLEDBQuery = 5
    End Enum

    Public Enum XlReferenceStyle
        xlA1 = 1
        xlR1C1 = -4150
    End Enum

    Public Enum XlSearchDirection
        xlNext = 1
        xlPrevious = 2
    End Enum

    Public Enum XlSearchOrder
        xlByRows = 1
        xlByColumns = 2
    End Enum

    Public Enum XlSheetType
        xlWorksheet = -4167
        xlChart = -4109
    End Enum

    Public Enum XlSheetVisibility
        xlSheetVisible = -1
        xlSheetVeryHidden = 2
        xlSheetHidden = 0
    End Enum

    Public Enum XlSortDataOption
        xlSortNormal = 0
    End Enum

    Public Enum XlSortMethod
        xlPinYin = 1
    End Enum

    Public Enum XlSortOn
        xlSortOnValues = 0
    End Enum

    Public Enum XlSortOrder
        xlAscending = 1
        xlDescending = 2
    End Enum

    Public Enum XlSortOrientation
        xlSortColumns = 1
    End Enum

    Public Enum XlThemeColor
        xlThemeColorAccent5 = 9
    End Enum

    Public Enum XlTotalsCalculation
        xlTotalsCalculationNone = 0
    End Enum

    Public Enum XlVAlign
        xlVAlignTop = -4160
    End Enum

    Public Enum XlWBATemplate
        xlWBATWorksheet = -4167
    End Enum

    Public Enum XlWindowState
        xlNormal = -4143
        xlMaximized = -4137
    End Enum

    Public Enum XlYesNoGuess
        xlGuess = 0
        xlYes = 1
        xlNo = 2
    End Enum

End Namespace
