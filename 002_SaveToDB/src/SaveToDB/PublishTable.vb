' Analyses an Excel table to choose a data type, size, uniqueness and key role for each column, so
' the table can be published as a database table, and then rebuilds formulas and formats on the
' table created from it. Load adds a synthetic integer ID entry followed by one entry per table
' column. Each entry is typed either from the linked database fields or by scanning cell values
' through DefineExcelColumnType and TestValue. FormatNewListObject later walks the same list to
' place formula columns in the new table and rewrite their references with AdaptFormula, then
' copies the remaining formats through an XML round trip. The later passes find columns by the
' NewExcelColumnName values recorded along the way.
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports Galtario.ConnectionWizard
Imports Galtario.Core
Imports Galtario.Data
Imports Galtario.ExcelCore
Imports Galtario.ExcelFormats
Imports Microsoft.Office.Interop.Excel

Namespace SaveToDB

    Friend NotInheritable Class PublishTable

#Region " Defines table columns and their properties for SaveToDB "


        ''' <summary>
        ''' Midnight; a date's time of day is compared with it to tell date-only values from values
        ''' with a time part.
        ''' </summary>
        Private Shared ZeroTime As New TimeSpan(0, 0, 0)

        Private Sub New()
        End Sub


        ''' <summary>
        ''' Loads a table looking the Excel data types.
        ''' </summary>
        ''' <param name="lo">ListObject to load</param>
        ''' <param name="columnInfoList">List to store the columns information</param>
        ''' <remarks></remarks>
        Friend Shared Sub Load(ByVal lo As ListObject, ByVal columnInfoList As IList(Of DbPublishColumnInfo))

            ' Only the first column can be taken as a row counter, because the flag is cleared as
            ' soon as that column uses it.
            Dim hasRowNumbers As Boolean = lo.HasRowNumbers

            ' new ID column
            Dim columnInfo As New DbPublishColumnInfo
            ' This entry is the synthetic ID column. Its values run from 0 to the row count minus
            ' one, so a table with 10 rows gives the range 0 to 9, unique by construction. It
            ' starts as the key and gives that role up when a real column can take it.
            columnInfo.IsPrimaryKey = True
            columnInfo.ExcelUniqueValues = True
            columnInfo.ExcelDataType = DbExcelType.Integer
            columnInfo.ExcelMinValue = 0
            columnInfo.ExcelMaxValue = lo.ListRows.Count - 1
            columnInfoList.Add(columnInfo)

            ' add all other columns
            Dim columnCount As Integer = lo.ListColumns.Count
            ' Table columns are numbered from 1, which matches their position in the list because
            ' the ID column sits at position 0.
            For c As Integer = 1 To columnCount

                Dim column As ListColumn = lo.ListColumns(c)
                ' Width, visibility, number format and alignment are read from the first data cell
                ' only and stand for the whole column.
                Dim cell As Global.Microsoft.Office.Interop.Excel.Range = column.DataBodyRange.Cells(1, 1)

                columnInfo = New DbPublishColumnInfo

                With columnInfo
                    .ColumnIndex = c
                    .ExcelColumnName = column.Name

                    .ColumnWidth = CType(cell.ColumnWidth, Integer)
                    .ColumnHidden = cell.EntireColumn.Hidden
                    .NumberFormat = CType(cell.NumberFormat, String)
                    .HorizontalAlignment = cell.HorizontalAlignment
                    .VerticalAlignment = cell.VerticalAlignment
                    .WrapText = cell.WrapText

                    If hasRowNumbers Then
                        hasRowNumbers = False
                        ' first column has counters: do not import, create a new ID column
                        .IsRowNum = True
                        .ExcelDataType = DbExcelType.UniqueString
                    ElseIf cell.HasFormula Then
                        .IsFormula = True
                        .ExcelDataType = DbExcelType.UniqueString
                        .ExcelFormulaR1C1 = CType(cell.FormulaR1C1, String)
                    Else
                        DefineExcelColumnType(column, columnInfo)
                        .DbColumnName = column.Name
                    End If
                End With

                columnInfoList.Add(columnInfo)
            Next

            ' if connected to DB, apply database information
            If UpdateFromDbListObject(lo, columnInfoList) Then
                ' UpdateFromDbListObject returns True only when every data column matched a
                ' database field. In that case the database key settings decide the key and the ID
                ' column stops being the key.
                columnInfoList(0).IsPrimaryKey = False
            Else
                ' Otherwise the first column that may be a key and holds unique values becomes the
                ' key. If none qualifies, the ID column stays the key under the name ID.
                With columnInfoList
                    For c As Integer = 1 To .Count - 1
                        If .Item(c).CanPrimaryKey AndAlso .Item(c).ExcelUniqueValues Then
                            .Item(c).IsPrimaryKey = True
                            .Item(0).IsPrimaryKey = False
                            Exit For
                        End If
                    Next

                    If .Item(0).IsPrimaryKey Then .Item(0).DbColumnName = "ID"
                End With
            End If

        End Sub


        ''' <summary>
        ''' Copies database names, types and key flags into the column list when the table is linked
        ''' to data. It returns True only if every data column finds a matching field. Header
        ''' translations are applied first, so headers renamed in Excel still reach their database
        ''' names.
        ''' </summary>
        Private Shared Function UpdateFromDbListObject(ByVal lo As ListObject, _
                ByVal columnInfoList As IList(Of DbPublishColumnInfo)) As Boolean

            ' A table with no linked object, or linked to something other than a table, view or
            ' OData source, returns False at once and leaves the list unchanged.
            Dim dbListObject As DbListObject = DbListObjects.GetDbListObject(lo)

            ' cancel if the table is not connected to data
            If dbListObject Is Nothing _
                OrElse Not (dbListObject.ObjectType.IsDbTableOrView _
                OrElse dbListObject.ObjectType.IsOData) Then Return False

            ' rename columns from translation
            Dim translator As IDictionary(Of String, String) = dbListObject.HeaderTranslations
            Dim dbName As String = Nothing
            If Not translator Is Nothing AndAlso translator.Count > 0 Then
                ' Row-counter and formula columns are skipped because they stand for no database
                ' field.
                For Each ci As DbPublishColumnInfo In columnInfoList
                    If Not ci.IsRowNum AndAlso Not ci.IsFormula _
                        AndAlso Not String.IsNullOrEmpty(ci.ExcelColumnName) _
                        AndAlso translator.TryGetValue(ci.ExcelColumnName, dbName) Then ci.DbColumnName = dbName
                Next
            End If

            ' assign field settings to columns
            Dim dbColumn As DbFieldBaseInfo = Nothing
            For Each ci As DbPublishColumnInfo In columnInfoList
                If ci.IsRowNum OrElse ci.IsFormula _
                    OrElse String.IsNullOrEmpty(ci.ExcelColumnName) Then Continue For

                ' base the selection in the name saved in the column, or directly the name, if neither has name
                dbColumn = dbListObject.GetFieldByName(If(String.IsNullOrEmpty(ci.DbColumnName), ci.ExcelColumnName, ci.DbColumnName))

                ' Columns already processed keep the database settings assigned before this
                ' return, except the key flag, which Load assigns again.
                If dbColumn Is Nothing Then
                    ' if no match by name: quit assignment;
                    ' other info will come from the appropriate method: Excel analysis or saved info in the list object
                    For Each prev As DbPublishColumnInfo In columnInfoList
                        ' Entry 0 is left alone so that, after this False return, Load can still
                        ' fall back to the ID column as key.
                        If prev IsNot columnInfoList(0) Then prev.IsPrimaryKey = False
                    Next
                    Return False

                Else
                    ci.DbColumnName = dbColumn.Name
                    ci.ExcelDataType = dbColumn.ExcelDataType
                    ' The database type text is built from the field's length, precision and scale
                    ' by its type properties.
                    ci.DbDataType = dbColumn.DataTypeProperties.FormatDataType(dbColumn.MaxLength, dbColumn.Precision, dbColumn.Scale)
                    ' Identity fields count as keys as well as primary key fields.
                    ci.IsPrimaryKey = dbColumn.IsPrimaryKey OrElse dbColumn.IsIdentity
                End If
            Next

            Return True

        End Function


        ''' <summary>
        ''' Types a plain data column by scanning all of its values. It records blanks, uniqueness,
        ''' the longest string and the widest, smallest and largest numbers, then picks one Excel
        ''' type from the candidates that survived every value.
        ''' </summary>
        Private Shared Sub DefineExcelColumnType(ByVal column As ListColumn, ByVal info As DbPublishColumnInfo)

            ' The value array is two-dimensional; the column index used below is the array's last
            ' column, which for a single-column range is its only one.
            Dim columnRange As Microsoft.Office.Interop.Excel.Range = column.DataBodyRange
            Dim pValues As Object(,) = columnRange.GetRangeValueArray
            Dim unknownTypes As String = String.Empty

            ' Nothing gives zero here, so the numeric bounds start at 0: the minimum never rises
            ' above 0 and the maximum never falls below 0.
            Dim maxStringLength As Integer = Nothing
            Dim maxIntegerDigits As Integer = Nothing
            Dim maxDecimals As Integer = Nothing
            Dim maxValue As Double = Nothing
            Dim minValue As Double = Nothing

            ' Every candidate flag starts True and TestValue only ever switches flags off, so a
            ' type survives only if no tested value rules it out.
            Dim isBlank As Boolean = True
            Dim canDouble As Boolean = True
            Dim canDatetime As Boolean = True
            Dim canDate As Boolean = True
            Dim canBoolean As Boolean = True
            Dim canGuid As Boolean = True

            Dim integerDigits As Integer
            Dim doubleTemp As Double = Nothing

            Dim newKeyCount As Integer = Nothing
            ' Holds the values collected for the uniqueness test, one slot per row.
            Dim newKeys(columnRange.Rows.Count - 1) As Object
            Dim c As Integer = pValues.GetUpperBound(1)
            Dim obj As Object
            Dim numberFormat As String

            For r As Integer = pValues.GetLowerBound(0) To pValues.GetUpperBound(0)
                obj = pValues(r, c)

                ' After the first blank cell no more values are collected, so the uniqueness test
                ' below is skipped.
                If obj Is Nothing Then
                    info.ExcelHasNothing = True

                Else
                    isBlank = False

                    If Not info.ExcelHasNothing Then
                        newKeys(newKeyCount) = obj
                        newKeyCount += 1
                    End If

                    TestValue(obj, unknownTypes, maxStringLength, canDouble, canDatetime, canDate, canBoolean, canGuid, doubleTemp)

                    If canDouble Then
                        ' A value that raises the maximum is not compared with the minimum; since
                        ' both bounds start at 0, such a value cannot be below the minimum anyway.
                        If doubleTemp > maxValue Then
                            maxValue = doubleTemp
                        ElseIf doubleTemp < minValue Then
                            minValue = doubleTemp
                        End If

                        ' Digits are counted from the invariant general format. 123.45 gives
                        ' "123.45" with the point at 3, so 3 integer digits and 6 - 3 - 1 = 2
                        ' decimals. 1E-05 gives 1 integer digit and 5 decimals from the exponent.
                        ' Any other text, such as 42 or 1E+20, counts its full length as integer
                        ' digits.
                        numberFormat = doubleTemp.ToString("G", CultureInfo.InvariantCulture)

                        Dim pointAt As Integer = numberFormat.IndexOf("."c)
                        Dim expAt As Integer = numberFormat.IndexOf("E"c)
                        Dim decimals As Integer

                        If pointAt > 0 Then
                            integerDigits = pointAt
                            decimals = numberFormat.Length - pointAt - 1
                            If decimals > maxDecimals Then maxDecimals = decimals
                        ElseIf expAt > 0 AndAlso numberFormat.Chars(expAt + 1) = "-"c Then
                            integerDigits = expAt
                            decimals = Integer.Parse(numberFormat.Substring(expAt + 2), CultureInfo.InvariantCulture)
                            If decimals > maxDecimals Then maxDecimals = decimals
                        Else
                            integerDigits = numberFormat.Length
                        End If

                        If integerDigits > maxIntegerDigits Then maxIntegerDigits = integerDigits
                    End If
                End If
            Next

            ' Uniqueness is tested only when the number of collected values equals the array's
            ' upper row bound; for a 1-based array this means no cell was blank.
            If newKeyCount = pValues.GetUpperBound(0) Then
                info.ExcelUniqueValues = True

                ' Trimming the unused slots keeps empty entries out of the sort.
                ReDim Preserve newKeys(newKeyCount - 1)

                Try
                    ' After sorting, equal values sit next to each other, so comparing neighbours
                    ' finds any duplicate. Values that cannot be compared with each other, such as
                    ' text mixed with numbers, make the sort throw, and the column is then treated
                    ' as not unique.
                    Array.Sort(newKeys)
                    Dim lastValue As Object = newKeys(0)
                    For i As Integer = 1 To newKeyCount - 1
                        If Equals(newKeys(i), lastValue) Then
                            info.ExcelUniqueValues = False
                            Exit For
                        Else
                            lastValue = newKeys(i)
                        End If
                    Next

                Catch ex As InvalidOperationException
                    info.ExcelUniqueValues = False
                Catch ex As ArgumentException
                    info.ExcelUniqueValues = False
                Catch ex As InvalidCastException
                    info.ExcelUniqueValues = False
                End Try

            End If

            With info
                ' The order of the tests sets precedence. GUID comes first; Boolean and date types
                ' are chosen only when the values are not all numeric, so a column of 0 and 1
                ' becomes Integer. A column with no values at all gets no data type here.
                If Not isBlank Then
                    If canGuid Then
                        .ExcelDataType = DbExcelType.Guid
                    ElseIf canBoolean AndAlso Not canDouble Then
                        .ExcelDataType = DbExcelType.Boolean
                    ElseIf canDatetime AndAlso Not canDouble Then
                        If canDate Then
                            .ExcelDataType = DbExcelType.Date
                        Else
                            .ExcelDataType = DbExcelType.DateTime
                        End If
                    ElseIf canDouble Then
                        If maxDecimals = 0 Then
                            .ExcelDataType = DbExcelType.Integer
                        ElseIf minValue >= 0 AndAlso maxValue <= 1 AndAlso .NumberFormat.Contains(":") Then
                            .ExcelDataType = DbExcelType.Time
                        Else
                            .ExcelDataType = DbExcelType.DecimalNumber
                        End If

                        ' The length includes the decimal point: a widest value of 3 integer
                        ' digits and 2 decimals gives 3 + 1 + 2 = 6.
                        .ExcelMaxLength = maxIntegerDigits + If(maxDecimals = 0, 0, 1 + maxDecimals)
                        .ExcelMaxScale = maxDecimals
                        .ExcelMaxValue = maxValue
                        .ExcelMinValue = minValue
                    Else
                        ' The remaining case is text, sized by the longest trimmed string value
                        ' seen.
                        .ExcelDataType = DbExcelType.Text
                        .ExcelMaxLength = maxStringLength
                    End If
                End If
            End With

        End Sub


        ''' <summary>
        ''' Narrows the candidate type flags using one cell value, choosing a branch by the runtime
        ''' type name. doubleValue is written only by the numeric branch and by the number parsing
        ''' of strings.
        ''' </summary>
        Private Shared Sub TestValue(ByVal value As Object, ByRef unknownTypes As String, _
            ByRef stringMaxLength As Integer, _
            ByRef canDouble As Boolean, _
            ByRef canDatetime As Boolean, _
            ByRef canDate As Boolean, _
            ByRef canBoolean As Boolean, _
            ByRef canGuid As Boolean, _
            ByRef doubleValue As Double _
            )

            Dim dateTemp As Date = Nothing
            Dim booleanTemp As Boolean = False
            Dim guidTemp As New Guid

            Select Case value.GetType().ToString

                Case "System.String"
                    Dim stringValue As String = Trim(CType(value, String))

                    ' Blank or all-space strings change no flag.
                    If Not String.IsNullOrEmpty(stringValue) Then

                        ' store string length
                        If stringValue.Length > stringMaxLength Then stringMaxLength = stringValue.Length

                        ' a single "0" at the beginning presumes a string (Spanish postal code)
                        If stringValue.StartsWith("0", StringComparison.Ordinal) Then canDouble = False

                        ' Boolean.TryParse accepts only the words true and false, ignoring case
                        ' and surrounding spaces.
                        If canBoolean AndAlso Not Boolean.TryParse(stringValue, booleanTemp) Then canBoolean = False

                        ' A number may be written either in the invariant format or in Excel's
                        ' culture; a match in either one keeps the numeric type possible.
                        If canDouble AndAlso Not Double.TryParse(stringValue, NumberStyles.Number, _
                                CultureInfo.InvariantCulture, doubleValue) AndAlso Not Double.TryParse(stringValue, _
                                NumberStyles.Number, AddInGlobal.ExcelCultureInfo, doubleValue) Then canDouble = False

                        If canDatetime Then
                            ' Either parse in the current culture keeps a date possible. A parsed
                            ' value with a time of day other than midnight rules out the date-only
                            ' type.
                            If Not DateTime.TryParse(stringValue, dateTemp) AndAlso _
                                Not DateTime.TryParse(stringValue, CultureInfo.CurrentCulture, _
                                    DateTimeStyles.NoCurrentDateDefault, dateTemp) Then
                                canDatetime = False
                                canDate = False
                            ElseIf Not dateTemp.TimeOfDay = ZeroTime Then
                                canDate = False
                            End If
                        End If

                        If canGuid Then
                            ' A GUID needs at least 36 characters. Once one parses, every other
                            ' type is ruled out for the column.
                            If stringValue.Length < 36 OrElse Not Guid.TryParse(stringValue, guidTemp) Then
                                canGuid = False
                            Else
                                canDatetime = False
                                canDate = False
                                canDouble = False
                                canBoolean = False
                            End If
                        End If
                    End If

                ' Numeric values keep Boolean possible only while every one of them is 0 or 1.
                Case "System.Double", "System.Decimal", "System.Int32", "System.Int64"
                    doubleValue = CType(value, Double)
                    If canBoolean AndAlso doubleValue <> 0 AndAlso doubleValue <> 1 Then canBoolean = False
                    canGuid = False

                Case "System.DateTime"
                    canBoolean = False
                    canDouble = False
                    canGuid = False

                    dateTemp = CType(value, DateTime)
                    If Not dateTemp.TimeOfDay = ZeroTime Then canDate = False

                Case "System.Boolean"
                    canDatetime = False
                    canDouble = False
                    canGuid = False

                ' Other runtime types change no flag. Each new type is reported once per column,
                ' tracked in unknownTypes by substring search.
                Case Else
                    Dim objType As String = value.GetType().ToString
                    If unknownTypes.IndexOf(objType, StringComparison.Ordinal) < 0 Then
                        unknownTypes &= " " & objType
                        MsgBox(LocalizationManager.GetString("Unprocessed Excel data type {0}", objType), MsgBoxStyle.Exclamation)
                    End If

            End Select

        End Sub


        ''' <summary>
        ''' Works in three passes over columnInfoList. The first maps or adds columns in the new
        ''' table and records their names in NewExcelColumnName. The second writes each formula
        ''' column's adapted formula. The third copies the base table's formats.
        ''' </summary>
        Public Shared Sub FormatNewListObject(ByVal baseListObject As ListObject, ByVal lo As ListObject, ByVal queryObject As String, ByVal columnInfoList As IList(Of DbPublishColumnInfo))

            Dim r As Global.Microsoft.Office.Interop.Excel.Range = lo.HeaderRowRange
            Dim app As Global.Microsoft.Office.Interop.Excel.Application = r.Application
            Dim column As Integer
            Dim newColumn As ListColumn

            With app
                Dim eventsEnabled As Boolean = .EnableEvents

                For ci As Integer = 0 To columnInfoList.Count - 1
                    With columnInfoList(ci)

                        ' Find a column in the table on the left of a possible insert point
                        ' to add the new column
                        If .IsFormula Then
                            column = -1

                            ' A formula column goes right after the nearest earlier entry whose
                            ' recorded or database name is a header of the new table, searched
                            ' leftward. ApplicationMatch gives a 1-based position, above 0 when
                            ' found.
                            For c As Integer = ci - 1 To 0 Step -1
                                column = ExcelFunctions.ApplicationMatch(app, If(String.IsNullOrEmpty(columnInfoList(c).NewExcelColumnName), columnInfoList(c).DbColumnName, columnInfoList(c).NewExcelColumnName), r, 0)
                                If column > 0 Then Exit For
                            Next

                            If eventsEnabled Then app.EnableEvents = eventsEnabled
                            Try
                                ' When no earlier column is found, or the one found is last, the
                                ' column is appended and the header range is read again because it
                                ' has grown.
                                If column < 1 Or column = r.Columns.Count Then
                                    newColumn = lo.ListColumns.Add()
                                    r = lo.HeaderRowRange
                                Else
                                    newColumn = lo.ListColumns.Add(column + 1)
                                End If
                                ' The name is read back after it is set, so the recorded name is
                                ' whatever Excel accepted.
                                newColumn.Name = .ExcelColumnName

                                ' save the column name
                                .NewExcelColumnName = newColumn.Name

                            Catch ex As COMException
                                MsgBox(ex.Message & vbNewLine & vbNewLine & ex.StackTrace, MsgBoxStyle.Exclamation, "SaveToDB New ListObject Format Initialization")

                            Finally
                                If eventsEnabled Then app.EnableEvents = eventsEnabled

                            End Try

                        Else
                            ' A plain column is recorded only when its database name is a header
                            ' of the new table. Unmatched columns keep an empty
                            ' NewExcelColumnName, and the later passes do not rename them.
                            If Not String.IsNullOrEmpty(.DbColumnName) Then
                                column = ExcelFunctions.ApplicationMatch(app, .DbColumnName, r, 0)
                                If column > 0 Then .NewExcelColumnName = .DbColumnName
                            End If
                        End If

                    End With
                Next
            End With

            ' copy the formulas to the first body row
            Dim bodyRange As Global.Microsoft.Office.Interop.Excel.Range = lo.DataBodyRange
            ' An empty table has no data body, so the formulas go into its insert row.
            If bodyRange Is Nothing Then bodyRange = lo.InsertRowRange

            ' bodyRange.FormulaR1C1 apparently doesn't translate the column references
            ' have to do the cells one by one

            With app

                Dim events As Boolean = .EnableEvents
                ' Events stay off while the formulas are written, and the Finally block turns them
                ' back on even if a write fails.
                If events Then .EnableEvents = False
                Try
                    For ci As Integer = 0 To columnInfoList.Count - 1
                        With columnInfoList(ci)

                            ' Only formula columns placed in the first pass get a formula; column
                            ' is their 1-based header position.
                            If .IsFormula And Not String.IsNullOrEmpty(.NewExcelColumnName) Then
                                column = ExcelFunctions.ApplicationMatch(app, .NewExcelColumnName, r, 0)
                                Try
                                    CType(bodyRange.Cells(1, column), Global.Microsoft.Office.Interop.Excel.Range).FormulaR1C1 = _
                                        AdaptFormula(.ExcelFormulaR1C1, baseListObject.Name, lo.Name, columnInfoList)
                                Catch ex As COMException
                                    MsgBox(ex.Message & vbNewLine & vbNewLine & ex.StackTrace, MsgBoxStyle.Exclamation, "SaveToDB New ListObject Format Formulas")
                                End Try
                            End If

                        End With
                    Next
                Finally
                    If events Then .EnableEvents = True
                End Try
            End With

            ' restore other formats using the XML method
            RestoreFormatsFull(baseListObject, lo, queryObject, columnInfoList)
        End Sub

        Private Shared Function AdaptFormula(ByVal formula As String, ByVal oldName As String, _
                ByVal newName As String, ByVal columnInfoList As IList(Of DbPublishColumnInfo)) As String

            For ci As Integer = 0 To columnInfoList.Count - 1
                With columnInfoList(ci)
                    If Not String.IsNullOrEmpty(.NewExcelColumnName) And _
                            Not String.Equals(.NewExcelColumnName, .ExcelColumnName, StringComparison.OrdinalIgnoreCase) Then
                        ' Both the short [@Name] form and the bracketed [@[Name]] form end up in
                        ' the bracketed form, which Excel also accepts for names with spaces.
                        formula = formula.Replace(String.Format(CultureInfo.InvariantCulture, "[@{0}]", .ExcelColumnName), String.Format(CultureInfo.InvariantCulture, "[@[{0}]]", .NewExcelColumnName))
                        formula = formula.Replace(String.Format(CultureInfo.InvariantCulture, "[@[{0}]]", .ExcelColumnName), String.Format(CultureInfo.InvariantCulture, "[@[{0}]]", .NewExcelColumnName))
                        formula = formula.Replace(String.Format(CultureInfo.InvariantCulture, "],[{0}]", .ExcelColumnName), String.Format(CultureInfo.InvariantCulture, "],[{0}]", .NewExcelColumnName))
                    End If
                End With
            Next

            ' The table name is swapped by plain text substitution wherever it occurs in the
            ' formula.
            formula = formula.Replace(oldName, newName)

            Return formula
        End Function

        Private Shared Sub RestoreFormatsFull(ByVal baseListObject As ListObject, ByVal lo As ListObject, ByVal queryObject As String, ByVal columnInfoList As IList(Of DbPublishColumnInfo))

            ' recover the format in XML
            Dim wb As Workbook = CType(CType(lo.Parent, Worksheet).Parent, Workbook)
            ' The base format is saved under the temporary name Temp, read back as XML text and
            ' then removed. After loading, the FormulaR1C1 property entries are renamed in the
            ' text, so the formulas stored for the base table are not applied under that property
            ' name.
            ExcelTableFormat.SaveFormat(baseListObject, "Temp", "SaveToDB_Data", False, True, True)
            Dim format As String = DbTableFormat.LoadFormatXML(wb, "Temp", False, True)
            ExcelTableFormat.ClearFormat(wb, "Temp", "SaveToDB_Data")

            ' the only property giving problems is FormulaR1C1
            format = format.Replace("property=""FormulaR1C1""", "property=""FormulaR1C1_""")

            ' adapt column names in the specification of the format
            For ci As Integer = 0 To columnInfoList.Count - 1
                With columnInfoList(ci)
                    ' Entries with a recorded name get their exact column name attribute text
                    ' replaced; other columns keep their base name in the XML.
                    If Not String.IsNullOrEmpty(.NewExcelColumnName) Then
                        format = format.Replace(String.Format(CultureInfo.InvariantCulture, _
                            "column name=""{0}""", .ExcelColumnName), String.Format(CultureInfo.InvariantCulture, "column name=""{0}""", .NewExcelColumnName))
                    End If
                End With
            Next

            ' apply the format and formula
            DbTableFormat.FormatTableFromXML(lo, queryObject, format)

        End Sub

        ''' <summary>
        ''' Applies the per-column formats captured by Load to the new table. Each column is located
        ''' by its recorded name, or else by its database name, and entries found neither way are
        ''' skipped.
        ''' </summary>
        Private Shared Sub RestoreFormats(ByVal lo As ListObject, ByVal columnInfoList As IList(Of DbPublishColumnInfo))

            Dim app As Global.Microsoft.Office.Interop.Excel.Application = lo.Application

            Dim headerRange As Global.Microsoft.Office.Interop.Excel.Range = lo.HeaderRowRange
            Dim bodyRange As Global.Microsoft.Office.Interop.Excel.Range = lo.DataBodyRange
            If bodyRange Is Nothing Then bodyRange = lo.InsertRowRange

            Try
                With columnInfoList
                    Dim column As Integer
                    For c As Integer = 0 To .Count - 1
                        With .Item(c)
                            If Not String.IsNullOrEmpty(.NewExcelColumnName) Then
                                column = ExcelFunctions.ApplicationMatch(app, .NewExcelColumnName, headerRange, 0)
                            ElseIf Not String.IsNullOrEmpty(.DbColumnName) Then
                                column = ExcelFunctions.ApplicationMatch(app, .DbColumnName, headerRange, 0)
                            Else
                                column = -1
                            End If

                            If column > 0 Then
                                bodyRange = lo.ListColumns(column).DataBodyRange
                                ' For an empty table, the insert-row cell of that column is
                                ' formatted instead.
                                If bodyRange Is Nothing Then bodyRange = CType(lo.InsertRowRange.Cells(1, column), Microsoft.Office.Interop.Excel.Range)

                                ' Formats are applied only to entries for which a number format
                                ' was captured.
                                If Not .NumberFormat Is Nothing Then

                                    bodyRange.NumberFormat = .NumberFormat

                                    bodyRange.ColumnWidth = .ColumnWidth
                                    bodyRange.EntireColumn.Hidden = .ColumnHidden

                                    bodyRange.HorizontalAlignment = .HorizontalAlignment
                                    bodyRange.VerticalAlignment = .VerticalAlignment

                                    bodyRange.WrapText = .WrapText

                                End If
                            End If
                        End With
                    Next
                End With
            Catch ex As COMException
                MsgBox(ex.Message & vbNewLine & vbNewLine & ex.StackTrace, MsgBoxStyle.Exclamation, "SaveToDB New ListObject Format Apply")
            End Try

        End Sub


#End Region

    End Class

End Namespace
