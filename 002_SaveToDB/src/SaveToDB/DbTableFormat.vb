' Moves table formats and saved views between Excel workbooks, an XML document and the database,
' and applies default number formats and data validation to database-backed tables. LoadFormatXML
' builds a table document from the SaveToDB_Data sheet (column formats) and the TableViews_Data
' sheet (query and pivot query views), and SaveFormatXML splits such a document back into those
' sheets, registering the view lists and the Queries list. LoadFormat and GetFormatColumns first
' look for formats stored in the workbook. When none are found, they fetch XML through
' DbLoadFormatXML, store it with SaveFormatXML and then apply or re-read it. Views are keyed by a
' prefix ("query:" or "pivotquery:") plus the object save key plus " - " and the view name, so the
' load and save sides must build keys the same way. LoadDefaultFormat works directly on the
' worksheet, temporarily changing the active sheet and selection and restoring them at the end.
Imports Microsoft.Office.Interop
Imports System.Text
Imports Galtario.Data
Imports Galtario.ExcelFormats
Imports Galtario.ExcelStorage
Imports Galtario.ExcelCore
Imports Galtario.Core
Imports System.Xml
Imports System.Globalization
Imports TableViews
Imports SaveToDB.AddInGlobal

Namespace SaveToDB
Friend NotInheritable Class DbTableFormat

    Private Sub New()
        ' Static class - no instantiation
    End Sub

    ''' <summary>
    ''' Copies only the saved views from one object to another. tableViewsOnly is True, so column
    ''' formats are left out, and skipPivot starts as False, so both query and pivot query views are
    ''' included; the XML is then written under the target's save key.
    ''' </summary>
    Friend Shared Sub CopyTableViews(sd As DbListObject, srcSd As DbListObject)
        Dim skipPivot As Boolean
        Dim formatXml As String = LoadFormatXML(srcSd.Workbook, srcSd.ObjectSaveKey, True, skipPivot)
        SaveFormatXML(sd.Workbook, sd.ObjectSaveKey, formatXml)
    End Sub

#Region "Generic Load/Save XML Functions"

    ''' <summary>
    ''' Returns Nothing when the loader reports failure; otherwise returns whatever XML the loader
    ''' produced, which callers still test with String.IsNullOrEmpty.
    ''' </summary>
    Friend Shared Function DbLoadFormatXML(connection As Galtario.Data.DbObjectConnection, queryObject As String) As String
        Dim xml As String = Nothing
        If Not DbLoader.LoadTableFormat(connection, queryObject, xml) Then
            Return Nothing
        End If
        Return xml
    End Function

    ''' <summary>
    ''' Builds one XML document with an optional columnFormats section and views/pivotviews
    ''' sections. skipPivotViews is both input and output: True on entry omits pivot query views,
    ''' and on exit it is also True when pivot views were found and skipped under the isXE check
    ''' below.
    ''' </summary>
    Friend Shared Function LoadFormatXML(wb As Excel.Workbook, objectSaveKey As String, tableViewsOnly As Boolean, ByRef skipPivotViews As Boolean) As String
        Dim xmlSb As New StringBuilder()
        xmlSb.AppendLine("<?xml version=""1.0"" encoding=""Unicode""?>")
        ' The ampersand is replaced first so that the entities produced by the later replacements
        ' are not escaped a second time; e.g. a key A&<B becomes A&#38;&#60;B.
        xmlSb.AppendFormat("<table name=""{0}"">{1}",
            objectSaveKey.Replace("&", "&#38;").Replace("""", "&#34;").Replace("<", "&#60;").Replace(">", "&#62;"), vbCrLf)

        ' Column formats come from SaveToDB_Data only when the caller asks for more than views and
        ' that sheet exists.
        If Not tableViewsOnly AndAlso WorksheetExists(wb, "SaveToDB_Data") Then
            xmlSb.AppendLine("<columnFormats>")
            Dim xml As String = ExcelTableFormat.LoadFormatXML(wb, "SaveToDB_Data", objectSaveKey)
            xmlSb.Append(xml)
            xmlSb.AppendLine("</columnFormats>")
        End If

        Dim tableViewsSheet As String = "TableViews_Data"
        If WorksheetExists(wb, tableViewsSheet) Then
            Dim viewTypes() As String
            If skipPivotViews Then
                viewTypes = New String() {"query:"}
            Else
                viewTypes = New String() {"query:", "pivotquery:"}
            End If
            ' pivotquery: is handled after query:, and only when skipPivotViews was False on
            ' entry.
            For Each viewType As String In viewTypes
                Dim viewNames As New List(Of String)()
                Dim listSaveKey As String = viewType & objectSaveKey
                ' For key Sales and type query:, the list of views is read from the name Views of
                ' [query:Sales], the same name SaveFormatXML writes.
                Dim viewsName As String = String.Format(CultureInfo.InvariantCulture, "Views of [{0}]", listSaveKey)
                ' Check for the existence of pivot views
                If String.Equals(viewType, "pivotquery:", StringComparison.Ordinal) AndAlso Not tableViewsOnly AndAlso DbConnectedObjectInfo.isXE Then
                    ' When pivot views exist for this key, they are left out of the XML and the
                    ' caller learns this through skipPivotViews.
                    If WorkbookAsDB.HasData(wb, tableViewsSheet, viewsName) Then
                        skipPivotViews = True
                        Continue For
                    End If
                End If
                ' Loop over the views declared for this list
                Dim views As Excel.Range = WorkbookAsDB.LoadRange(wb, tableViewsSheet, viewsName, 2)
                If views IsNot Nothing Then
                    ' Range.Value returns a 1-based two-dimensional array, so the loop reads
                    ' column 1 from row 1 to the last row.
                    Dim viewsData As Object(,) = CType(views.Value(Type.Missing), Object(,))
                    For i As Integer = 1 To viewsData.GetUpperBound(0)
                        Dim viewName As String = CStr(viewsData(i, 1))
                        viewNames.Add(viewName)
                    Next
                End If
                ' Save the views to XML
                If (viewNames.Count > 0) Then
                    ' Each view type gets its own wrapper element, pivotviews or views, which
                    ' SaveFormatXML looks up again by these names.
                    xmlSb.AppendLine(If(viewType = "pivotquery:", "<pivotviews>", "<views>"))
                    For Each viewName As String In viewNames
                        ' Each view's format is stored under prefix + save key + " - " + view
                        ' name, e.g. query:Sales - Monthly; SaveFormatXML builds the same key.
                        listSaveKey = viewType & objectSaveKey & " - " & viewName
                        xmlSb.AppendFormat("<view name=""{0}"">{1}",
                            viewName.Replace("&", "&#38;").Replace("""", "&#34;").Replace("<", "&#60;").Replace(">", "&#62;"), vbCrLf)
                        Dim xml As String = ExcelTableFormat.LoadFormatXML(wb, tableViewsSheet, listSaveKey)
                        xmlSb.Append(xml)
                        xmlSb.AppendLine("</view>")
                    Next
                    xmlSb.AppendLine(If(viewType = "pivotquery:", "</pivotviews>", "</views>"))
                End If
            Next
        End If

        ' The closing element is written in every case, so even when neither sheet exists the
        ' result is a well-formed table document with no sections.
        xmlSb.AppendLine("</table>")
        Return xmlSb.ToString()
    End Function

    ''' <summary>
    ''' Parses the XML and writes its parts into the workbook sheets; returns False only when the
    ''' XML cannot be parsed, which is reported through Trace rather than a message box.
    ''' </summary>
    Friend Shared Function SaveFormatXML(wb As Excel.Workbook, objectSaveKey As String, xml As String) As Boolean
        Dim xmlDoc As New XmlDocument()
        ' With no resolver, external DTDs or entities referenced by the XML are not fetched while
        ' parsing.
        xmlDoc.XmlResolver = Nothing
        Try
            xmlDoc.LoadXml(xml)
        Catch ex As XmlException
            Trace.WriteLine(LocalizationManager.GetString("The XML for {0} is not valid", objectSaveKey))
            Return False
        End Try

        Dim listSaveKey As String = objectSaveKey
        Dim node As XmlNode

        node = xmlDoc.SelectSingleNode("table/columnFormats")
        ' Column formats are written only into an existing SaveToDB_Data sheet; this method does
        ' not create that sheet, unlike TableViews_Data below.
        If node IsNot Nothing AndAlso WorksheetExists(wb, "SaveToDB_Data") Then
            ExcelTableFormat.SaveFormatXML(wb, "SaveToDB_Data", listSaveKey, node)
        End If

        Dim viewsChanged As Boolean = False
        ' Both view types are checked; a missing section leaves the stored views of that type
        ' untouched and does not count as a change.
        For Each viewType As String In New String() {"query:", "pivotquery:"}
            node = xmlDoc.SelectSingleNode(If(viewType = "pivotquery:", "table/pivotviews", "table/views"))
            If node IsNot Nothing Then
                viewsChanged = True
                Dim viewSheet As String = "TableViews_Data"
                ' Create the table views DB if it doesn't exist
                WorkbookAsDB.InsertSheet(wb, viewSheet)
                ' Record a list of saved views
                Dim newViewsValue As Object(,) = New Object(node.ChildNodes.Count - 1, 1) {}
                ' Each child of the views node becomes one row of newViewsValue, with the view
                ' name in column 0, and its format is saved under its own key.
                For i As Integer = 0 To node.ChildNodes.Count - 1
                    Dim viewNode As XmlNode = node.ChildNodes(i)
                    Dim viewName As String = viewNode.Attributes("name").Value
                    newViewsValue(i, 0) = viewName
                    listSaveKey = viewType & objectSaveKey & " - " & viewName
                    ' Save the views to the table views DB
                    ExcelTableFormat.SaveFormatXML(wb, viewSheet, listSaveKey, viewNode)
                Next
                ' Add the views to the views of list
                listSaveKey = viewType & objectSaveKey
                ' The list of views for this type is saved under Views of [prefix + key], the name
                ' LoadFormatXML reads back.
                WorkbookAsDB.SaveArray(wb, viewSheet, String.Format(CultureInfo.InvariantCulture, "Views of [{0}]", listSaveKey), newViewsValue)
                ' Add the query to the list of queries containing saved views
                If Not String.Equals(viewType, "pivotquery:", StringComparison.Ordinal) Then
                    Dim newQueriesCount As Integer = 0
                    Dim queryAdded As Boolean = False
                    ' Only plain query views are registered in the Queries list; existing rows are
                    ' read from 1 to the upper bound, column 1.
                    Dim oldQueries As Object(,) = WorkbookAsDB.LoadArray(wb, viewSheet, "Queries", 2)
                    If oldQueries IsNot Nothing Then
                        ' The new array has room for every old row plus one. E.g. with an upper
                        ' bound of 3, rows 1 to 3 are copied to 0 to 2 and, if the key is new, it
                        ' goes to row 3, giving a count of 4; the count passed to SaveArray limits
                        ' what is written, so the spare row stays unused.
                        newViewsValue = New Object(oldQueries.GetUpperBound(0) + 1, 0) {}
                        For i As Integer = 1 To oldQueries.GetUpperBound(0)
                            newViewsValue(newQueriesCount, 0) = oldQueries(i, 1)
                            newQueriesCount += 1
                            ' The comparison is case-insensitive, so Sales and SALES count as the
                            ' same query and no duplicate is appended.
                            If LCase(CStr(oldQueries(i, 1))) = LCase(objectSaveKey) Then queryAdded = True
                        Next
                        If Not queryAdded Then
                            newViewsValue(newQueriesCount, 0) = objectSaveKey
                            newQueriesCount += 1
                        End If
                    Else
                        ' With no existing list, the list starts with this key alone.
                        newQueriesCount = 1
                        ReDim newViewsValue(0, 0)
                        newViewsValue(0, 0) = objectSaveKey
                    End If
                    ' Save to worksheet
                    WorkbookAsDB.SaveArray(wb, viewSheet, "Queries", newViewsValue, newQueriesCount)
                End If
            End If
        Next

        ' Reload the views of the workbook
        If viewsChanged Then DvApp.ReloadWorkbook(wb)

        ' Returns True even when the XML contained none of the known sections.
        Return True
    End Function

    ''' <summary>
    ''' Applies only the columnFormats section to the given table; views in the XML are ignored
    ''' here. Unlike SaveFormatXML, a parse error is shown to the user in a message box, and a
    ''' missing section returns False.
    ''' </summary>
    Friend Shared Function FormatTableFromXML(lo As Excel.ListObject, objectSaveKey As String, xml As String) As Boolean
        Dim xmlDoc As New XmlDocument()
        xmlDoc.XmlResolver = Nothing
        Try
            xmlDoc.LoadXml(xml)
        Catch ex As XmlException
            MsgBox(LocalizationManager.GetString("The XML for {0} is not valid", objectSaveKey), MsgBoxStyle.Exclamation)
            Return False
        End Try

        Dim node As XmlNode

        node = xmlDoc.SelectSingleNode("table/columnFormats")
        If node IsNot Nothing Then
            ' Set the table format
            Return ExcelTableFormat.LoadFormat(lo, objectSaveKey, "SaveToDB_Data", False, False, node)
        End If
        Return False
    End Function

#End Region

#Region "Normal (Table) Format Methods"

    ''' <summary>
    ''' Stores the table's current format in SaveToDB_Data under the object's save key, passing the
    ''' object's own validation capability.
    ''' </summary>
    Friend Shared Sub SaveFormat(sd As DbListObject)
        ExcelTableFormat.SaveFormat(sd.ListObject, sd.ObjectSaveKey, "SaveToDB_Data", False, True, sd.CanHasValidation)
    End Sub

    ''' <summary>
    ''' Order of resolution: an empty key fails; an object with neither a list nor a database
    ''' connection string needs nothing; a list is formatted from the workbook when the add-in is
    ''' enabled; without a list, a format already stored in either data sheet counts as success.
    ''' Only if none of these succeed is the format fetched from the database.
    ''' </summary>
    Friend Shared Function LoadFormat(sd As DbListObject) As Boolean
        Dim objectSaveKey As String = sd.ObjectSaveKey
        If String.IsNullOrEmpty(objectSaveKey) Then Return False
        If sd.ListObject Is Nothing AndAlso sd.Connection.DatabaseConnectionString Is Nothing Then
            ' This is neither a list nor a connection - nothing to do!
            Return True
        End If

        If sd.ListObject IsNot Nothing Then
            ' Call the format library - it will do everything on its own.
            If AddInEnabled(sd.Workbook) Then
                ' A False result here, or a disabled add-in, falls through to the database path
                ' below instead of returning.
                If ExcelTableFormat.LoadFormat(sd.ListObject, objectSaveKey, "SaveToDB_Data", False, False, Nothing) Then
                    Return True
                End If
            End If
        Else
            ' If a DB sheet has the format, there is nothing to load
            If (WorksheetExists(sd.Workbook, "TableViews_Data") AndAlso
                    ExcelTableFormat.HasFormat(sd.Workbook, objectSaveKey, "TableViews_Data")) _
                 OrElse (WorksheetExists(sd.Workbook, "SaveToDB_Data") AndAlso
                    ExcelTableFormat.HasFormat(sd.Workbook, objectSaveKey, "SaveToDB_Data")) Then
                Return True
            End If
        End If

        ' Loading the saved format failed or there is no format, so let's load the format from the DB
        Dim formatXml As String = DbLoadFormatXML(sd.Connection, sd.QueryObject)

        ' An empty or failed database result means there is no format to apply anywhere.
        If String.IsNullOrEmpty(formatXml) Then
            ' We don't know how to load this format
            Return False
        Else
            ' Set the format XML after detecting validity
            SaveFormatXML(sd.Workbook, objectSaveKey, formatXml)

            ' FormatTableFromXML parses the same XML again and shows its own message when it is
            ' invalid.
            If sd.ListObject IsNot Nothing Then
                ' If this is a table, apply the format
                If Not FormatTableFromXML(sd.ListObject, objectSaveKey, formatXml) Then
                    Return False
                End If
                ' Column 1 is only narrowed when the table starts to its right, so the table's own
                ' first column is never resized here.
                If sd.ListObject.Range.Column > 1 Then
                    ' Set the width for column A to match the standard
                    DirectCast(sd.Worksheet.Columns(1), Excel.Range).ColumnWidth = 1.86
                End If
            ElseIf sd.PivotTable IsNot Nothing Then
                ' If this is a pivot table, load the first view if it exists
                Dim dvList As New DvListObject(sd.PivotTable)
                ' Without a list, a pivot table takes its format from its first saved view; having
                ' no views means nothing to load, which still counts as success.
                Dim views As IList(Of String) = DvApp.GetViews(dvList)
                If views.Count = 0 Then Return True
                DvApp.LoadView(dvList, views(0))
            End If

            Return True
        End If
    End Function

    ''' <summary>
    ''' Objects without a list have no formulas to restore and count as success; otherwise success
    ''' depends on the add-in being enabled and the library finding saved formulas.
    ''' </summary>
    Friend Shared Function LoadFormulasOnly(sd As DbListObject) As Boolean
        If sd.ListObject Is Nothing Then Return True

        Dim objectSaveKey As String = sd.ObjectSaveKey
        If AddInEnabled(sd.Workbook) AndAlso ExcelTableFormat.LoadFormulasOnly(sd.ListObject, objectSaveKey, "SaveToDB_Data") Then
            Return True
        End If

        Return False
    End Function

#End Region

#Region "Format-related Methods"

    ''' <summary>
    ''' Fills columns and formulaColumns for the object's saved column format. Both are cleared
    ''' first, so a disabled add-in or a missing format leaves them empty. When the workbook has no
    ''' saved columns, the format is fetched from the database, stored in the workbook and read once
    ''' more.
    ''' </summary>
    Friend Shared Sub GetFormatColumns(connectionInfo As DbConnectedObjectInfo, columns As IList(Of String), formulaColumns As ISet(Of String))
        ' Clear initial.
        columns.Clear()
        formulaColumns.Clear()
        If Not AddInEnabled(connectionInfo.Workbook) Then Return
        ' Get the format columns
        ExcelTableFormat.GetFormatColumns(connectionInfo.Workbook, connectionInfo.ObjectSaveKey, "SaveToDB_Data", columns, formulaColumns)
        If columns Is Nothing OrElse columns.Count <= 0 Then
            ' If no column format is saved, load the format from the DB
            Dim formatXml As String = DbLoadFormatXML(connectionInfo.Connection, connectionInfo.QueryObject)
            If Not String.IsNullOrEmpty(formatXml) Then
                SaveFormatXML(connectionInfo.Workbook, connectionInfo.ObjectSaveKey, formatXml)
                ' Retry getting columns
                ExcelTableFormat.GetFormatColumns(connectionInfo.Workbook, connectionInfo.ObjectSaveKey, "SaveToDB_Data", columns, formulaColumns)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Replaces any validation on the range with a stop-style rule. A rule is added only when
    ''' formula1 is non-empty, and formula2 is passed only for two-bound operators such as
    ''' xlBetween. The error message fills the datatype into the localized text, e.g. varchar(50).
    ''' </summary>
    Private Shared Sub AddValidation(r As Excel.Range, validationType As Excel.XlDVType, validationOperator As Excel.XlFormatConditionOperator, formula1 As String, formula2 As String, datatype As String)
        If String.IsNullOrEmpty(formula1) Then Return
        Dim title As String = LocalizationManager.GetString("Datatype Control")
        Dim msg As String = LocalizationManager.GetString("The column requires values of the {0} datatype.")
        With r.Validation
            .[Delete]()
            If String.IsNullOrEmpty(formula2) Then
                .Add(validationType, Excel.XlDVAlertStyle.xlValidAlertStop, validationOperator, formula1)
            Else
                .Add(validationType, Excel.XlDVAlertStyle.xlValidAlertStop, validationOperator, formula1, formula2)
            End If
            .ErrorMessage = String.Format(CultureInfo.InvariantCulture, msg, datatype)
            .ErrorTitle = title
        End With
    End Sub

    ''' <summary>
    ''' Only Double values, read as OLE Automation dates, and DateTime values are examined, and one
    ''' with a non-zero time of day returns True. E.g. 2.25 converts to 06:00 on its day and gives
    ''' True, while 2.0 is midnight and gives False; Nothing and all other types give False.
    ''' </summary>
    Private Shared Function ValueHasTime(value As Object) As Boolean
        If value Is Nothing Then Return False
        Select Case value.GetType.ToString()
            Case "System.Double"
                Dim dt As DateTime = DateTime.FromOADate(CDbl(value))
                If Not dt.Equals(dt.Date) Then Return True
            Case "System.DateTime"
                Dim dt As DateTime = CDate(value)
                If Not dt.Equals(dt.Date) Then Return True
        End Select
        Return False
    End Function

    ''' <summary>
    ''' A single cell returns a scalar from Value, so it is tested directly. For larger ranges only
    ''' the first 10 rows of the first column are sampled, e.g. a 25-row column checks rows 1 to 10.
    ''' </summary>
    Private Shared Function RangeHasTime(r As Excel.Range) As Boolean
        If r.Cells.Count = 1 Then
            Return ValueHasTime(r.Value(Type.Missing))
        Else
            Dim values As Object(,) = CType(r.Value(Type.Missing), Object(,))
            For i As Integer = 1 To If(values.GetUpperBound(0) > 10, 10, values.GetUpperBound(0))
                If ValueHasTime(values(i, 1)) Then Return True
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' Applies default number formats, datatype validation and required-value highlighting to each
    ''' field found in the table, then sizes columns and rows. The table's sheet is activated
    ''' because Range.Select, used for the conditional formats, works only on the active sheet; the
    ''' previous sheet and selection are restored at the end.
    ''' </summary>
    Friend Shared Sub LoadDefaultFormat(sd As DbListObject)
        Dim lo As Excel.ListObject = sd.ListObject
        If lo Is Nothing Then
            Return
        End If
        Dim ws As Excel.Worksheet = DirectCast(lo.Parent, Excel.Worksheet)
        Dim r As Excel.Range = lo.Range
        Dim app As Excel.Application = ws.Application

        ' Store the current active sheet and selection - we will change these
        Dim activeSheet As Object = app.ActiveSheet
        ' The selection is captured only when the active sheet is a worksheet; on other sheet
        ' types it may not be a Range.
        Dim initialSelection As Excel.Range = If(ExcelFunctions.GetSheetType(activeSheet) = Excel.XlSheetType.xlWorksheet,
                                                 TryCast(ws.Application.Selection, Excel.Range),
                                                 Nothing)

        ' Record only if we changed the active sheet
        Dim sheetChanged As Boolean = False
        If ws.Name <> ExcelFunctions.GetSheetName(activeSheet) Then
            ws.Activate()
            sheetChanged = True
        End If

        ' Load the field information
        Dim columnNumbers As IDictionary(Of String, Integer) = lo.GetColumnNumbers()

        ' Load "old" field names to properly align column numbers - this is only relevant when switching
        ' Note: no need to attempt changing anything if we already have the new name in the dictionary
        Dim dict As IDictionary(Of String, String) = sd.HeaderTranslations
        Dim colForName As Integer
        ' For each pair whose Value is not yet a column name but whose Key is, the Value is mapped
        ' to the Key's column. E.g. a pair OldName → NewName with OldName in column 3 adds NewName
        ' = 3, so the field loop below finds it.
        For Each kvp As KeyValuePair(Of String, String) In dict
            If Not columnNumbers.ContainsKey(kvp.Value) AndAlso columnNumbers.TryGetValue(kvp.Key, colForName) Then
                ' Fix the missing key
                columnNumbers(kvp.Value) = colForName
            End If
        Next

        Dim fmtRange As Excel.Range

        ' Get the table edit state
        Dim wasEditable As Boolean = sd.IsEditable

        For Each field As DbFieldInfo In sd.Fields
            ' TryGetValue resets colForName to 0 when the name is missing, so fields without a
            ' column are skipped and no column number carries over from the previous field.
            columnNumbers.TryGetValue(field.Name, colForName)
            If colForName > 0 Then
                ' Select the data cells of the column below the header
                fmtRange = DirectCast(r.Columns(colForName), Excel.Range)
                ' The range runs from the row below the header to the last row of the table
                ' column; e.g. a column spanning rows 5 to 14 gives data cells in rows 6 to 14.
                With ws.Range(ws.Cells(DirectCast(fmtRange.Cells(1, 1), Excel.Range).Row + 1,
                                         fmtRange.Column),
                             ws.Cells(DirectCast(fmtRange.Cells(1, 1), Excel.Range).Row +
                                      fmtRange.Rows.Count - 1,
                                      fmtRange.Column))

                    ' Apply datatype properties
                    Try
                        ' Number formats match the type name exactly as stored; COM errors from
                        ' setting them are swallowed, so one field cannot stop the rest.
                        Select Case field.DataType
                            Case "date"
                                ' Date
                                .NumberFormat = "m/d/yyyy"
                            Case "time"
                                ' Time
                                .NumberFormat = "h:mm"
                            Case "datetime", "smalldatetime"
                                ' Datetime
                                If RangeHasTime(.Cells) Then
                                    .NumberFormat = "m/d/yyyy h:mm"
                                Else
                                    .NumberFormat = "m/d/yyyy"
                                End If
                            Case "datetime2", "datetimeoffset",
                                "timestamp", "time with tz", "timestamp with tz"

                                ' Date and time
                                .NumberFormat = "m/d/yyyy h:mm"
                        End Select
                    Catch ex As System.Runtime.InteropServices.COMException
                    End Try
                    ' Validation and required-value highlighting are added only when the table was
                    ' editable at the start and the field is writable.
                    If wasEditable AndAlso Not field.DataTypeProperties.IsReadOnly Then
                        ' Add datatype validation
                        Try
                            ' Here the type name is lower-cased first, so matching does not depend
                            ' on its case.
                            Select Case LCase(field.DataType)
                                ' Decimal validation with a not-equal test against one fixed
                                ' number accepts any numeric value, while Excel still rejects
                                ' text.
                                Case "decimal", "float", "money", "numeric", "smallmoney", "real", "number", "binary_float", "binary_double", "decfloat"
                                    ' Any decimal number
                                    AddValidation(.Cells, Microsoft.Office.Interop.Excel.XlDVType.xlValidateDecimal, Excel.XlFormatConditionOperator.xlNotEqual _
                                                  , "-111222333444555666777888999000", Nothing, field.DataType _
                                                  )
                                Case "datetime", "datetime2", "datetimeoffset", "smalldatetime", "timestamp", "time with tz", "timestamp with tz"
                                    ' Date/Time
                                    ' Date after 1/1/1900
                                    AddValidation(.Cells, Microsoft.Office.Interop.Excel.XlDVType.xlValidateDate, Excel.XlFormatConditionOperator.xlGreater _
                                                  , "1/1/1900", Nothing, field.DataType _
                                                  )
                                Case "date"
                                    ' Date
                                    ' Date after 1/1/1900
                                    AddValidation(.Cells, Microsoft.Office.Interop.Excel.XlDVType.xlValidateDate, Excel.XlFormatConditionOperator.xlGreater _
                                                  , "1/1/1900", Nothing, field.DataType _
                                                  )
                                Case "time"
                                    AddValidation(.Cells, Microsoft.Office.Interop.Excel.XlDVType.xlValidateTime, Excel.XlFormatConditionOperator.xlGreater _
                                                  , "0:00", Nothing, field.DataType _
                                                  )
                                Case "bigint"
                                    ' Max value:
                                    ' 9223372036854775807
                                    AddValidation(.Cells, Microsoft.Office.Interop.Excel.XlDVType.xlValidateWholeNumber, Excel.XlFormatConditionOperator.xlBetween _
                                                  , "-9223372036854775808", "9223372036854775807", field.DataType _
                                                  )
                                Case "int", "integer"
                                    ' Max value:
                                    ' 2147483647
                                    AddValidation(.Cells, Microsoft.Office.Interop.Excel.XlDVType.xlValidateWholeNumber, Excel.XlFormatConditionOperator.xlBetween _
                                                  , "-2147483648", "2147483647", field.DataType _
                                                  )
                                Case "smallint"
                                    ' Max value:
                                    ' 32767
                                    AddValidation(.Cells, Microsoft.Office.Interop.Excel.XlDVType.xlValidateWholeNumber, Excel.XlFormatConditionOperator.xlBetween _
                                                  , "-32768", "32767", field.DataType _
                                                  )
                                Case "tinyint"
                                    ' Max value:
                                    ' 255
                                    AddValidation(.Cells, Microsoft.Office.Interop.Excel.XlDVType.xlValidateWholeNumber, Excel.XlFormatConditionOperator.xlBetween _
                                                  , "0", "255", field.DataType _
                                                  )
                                Case "ntext", "text"
                                    ' Not validated
                                Case "char", "nchar", "nvarchar", "varchar", "varchar2", "nvarchar2", "character"
                                    ' MaxLength is converted to text and parsed with the invariant
                                    ' culture, and only a positive length adds a rule. E.g.
                                    ' nvarchar with MaxLength 50 allows at most 50 characters and
                                    ' names the type nvarchar(50) in the message.
                                    Dim textLength As Integer = 0
                                    If Integer.TryParse(CStr(field.MaxLength), NumberStyles.Integer, CultureInfo.InvariantCulture, textLength) Then
                                        If textLength > 0 Then
                                            ' String
                                            AddValidation(.Cells, Microsoft.Office.Interop.Excel.XlDVType.xlValidateTextLength,
                                                      Excel.XlFormatConditionOperator.xlLessEqual, CStr(field.MaxLength), Nothing,
                                                      String.Format(CultureInfo.InvariantCulture, "{0}({1})", field.DataType, field.MaxLength)
                                                      )

                                        End If
                                    End If
                                ' string and bit columns get no rule; uniqueidentifier requires
                                ' exactly 36 characters, the length of a GUID in its hyphenated
                                ' text form.
                                Case "string"
                                    ' Let the user enter anything they want
                                Case "bit"
                                    ' Bool - not validated
                                Case "uniqueidentifier"
                                    ' GUID - validate the length only!
                                    AddValidation(.Cells, Microsoft.Office.Interop.Excel.XlDVType.xlValidateTextLength,
                                                  Excel.XlFormatConditionOperator.xlEqual, "36", Nothing, field.DataType
                                                  )
                                Case "binary", "geography", "geometry", "hierarchyid", "image", "sql_variant", "sysname", "varbinary", "xml"
                                    ' Not handled
                            End Select
                        Catch ex As System.Runtime.InteropServices.COMException
                        End Try
                        ' A field that is required and not filled by the database (through an
                        ' identity, a computed value or a default) gets a conditional format that
                        ' highlights blank cells.
                        If Not field.IsNullable AndAlso Not field.IsIdentity AndAlso Not field.IsComputed AndAlso field.ColumnDefault Is Nothing Then
                            ' The range is selected because the ISBLANK formula uses a relative
                            ' address, which Excel resolves against the active cell, so each cell
                            ' tests itself; e.g. data starting at C6 gives =ISBLANK(C6).
                            .Select()
                            Dim address As String = DirectCast(.Cells(1, 1), Excel.Range).Address(False, False, Excel.XlReferenceStyle.xlA1)
                            Dim formula As String = String.Format(CultureInfo.InvariantCulture, "=ISBLANK({0})", address)
                            Try
                                Dim fc1 As Excel.FormatCondition = DirectCast(.FormatConditions.Add(Excel.XlFormatConditionType.xlExpression, Type.Missing,
                                             formula, Type.Missing, Type.Missing, Type.Missing,
                                             Type.Missing, Type.Missing),
                                             Excel.FormatCondition)
                                fc1.Interior.Color = 65535
                                fc1.StopIfTrue = False
                            Catch ex As System.Runtime.InteropServices.COMException
                            End Try
                        End If

                    End If

                End With
            End If
        Next

        ' Every table column is auto-fitted and then capped at a width of 70.71, so long values do
        ' not make columns very wide.
        For Each fmtRange In r.Columns
            fmtRange.EntireColumn.AutoFit()
            If CDbl(fmtRange.ColumnWidth) > 70.71 Then
                fmtRange.ColumnWidth = 70.71
            End If
        Next

        ' Hide the row number column and set the width of column A to 1.86
        If lo.HasRowNumbers() Then
            ' With row numbers, the table's first column is hidden, and the second is hidden too
            ' when its header is exactly _EditLink (case-sensitive).
            fmtRange = DirectCast(r.Columns(1), Excel.Range)
            fmtRange.Hidden = True
            If fmtRange.Column > 1 Then
                DirectCast(ws.Columns(1), Excel.Range).ColumnWidth = 1.86
            End If
            fmtRange = DirectCast(r.Columns(2), Excel.Range)
            If String.Equals(CStr(DirectCast(fmtRange.Cells(1, 1), Excel.Range).Value(Type.Missing)), "_EditLink", StringComparison.Ordinal) Then
                fmtRange.Hidden = True
            End If
        End If

        ' AutoFit rows to ensure the maximum table readability
        r.EntireRow.AutoFit()

        ' Restore the active sheet if changed
        If sheetChanged Then
            ExcelFunctions.SheetActivate(activeSheet)
        End If

        ' Restore the initial selection if changed
        If initialSelection IsNot Nothing Then
            ' Runs after the sheet is restored, since Select needs its sheet to be active.
            initialSelection.Select()
        End If
    End Sub

#End Region

End Class
End Namespace
