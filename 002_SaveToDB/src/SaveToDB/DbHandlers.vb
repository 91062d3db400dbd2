Imports System.Collections.Generic
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Text

Imports Galtario.Core
Imports Galtario.Data
Imports Galtario.ExcelCore
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop

Namespace SaveToDB
''' <summary>
''' Shared dispatcher for the handlers configured on a database-bound table. It picks the handlers
''' that match an event (context menu, actions, selection change, double click, cell change) and a
''' column, and fills their parameters from the cell and row. It then runs each one as a sheet
''' query, a popup or task pane query, a macro, a shell command, a browser link or change SQL.
''' </summary>
Friend NotInheritable Class DbHandlers

    ''' <summary>
    ''' Shared by every popup, task pane and selection-change query that RunPopupQuery starts, so
    ''' all of those runs go through one DbAsyncQuery instance.
    ''' </summary>
    Private Shared AsyncQuery As New DbAsyncQuery
    ''' <summary>
    ''' Set to True after the list range popup has been given extra items, so the next RightClick
    ''' scans and removes them. ClearContextMenu sets it back to False, and so does RightClick when
    ''' no handler applies.
    ''' </summary>
    Private Shared IsContextMenuActive As Boolean = True
    ''' <summary>
    ''' The cell that was right-clicked when drill-down items were last added.
    ''' ContextMenuButton_Click rebuilds its context from this cell, so Nothing means a button click
    ''' is ignored. RightClickPivotTable and ClearContextMenu reset it.
    ''' </summary>
    Private Shared ContextMenuTarget As Excel.Range = Nothing

    ''' <summary>
    ''' Private constructor, because the class holds only shared members and is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    Friend Shared Function IsHandlerExecutable(handler As DbHandlerInfo, values As IDictionary(Of String, Object)) As Boolean
        If (handler.HandlerType.IsHttp OrElse handler.HandlerType.IsRunCmd) Then
            Dim command As DbConnectedObjectInfo = handler.HandlerConnectedObject
            If (command Is Nothing) Then
                Return False
            End If
            ' This writes the values into the handler's own connected object, so its CommandText
            ' afterwards reflects this cell. RunQuery fills it again before running.
            command.SetCommandValues(values)
            Dim text As String = command.CommandText
            If (String.IsNullOrEmpty(text) OrElse
                text.Equals("http://", StringComparison.OrdinalIgnoreCase) OrElse
                text.Equals("https://", StringComparison.OrdinalIgnoreCase) OrElse
                text.Equals("mailto:", StringComparison.OrdinalIgnoreCase) OrElse
                (text.IndexOf("http:///", StringComparison.OrdinalIgnoreCase) >= 0) OrElse
                (text.IndexOf("https:///", StringComparison.OrdinalIgnoreCase) >= 0) OrElse
                (text.IndexOf("mailto:&", StringComparison.OrdinalIgnoreCase) >= 0)) Then
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' The overload without a context does no executability check, so every correct handler that
    ''' matches the event and column is returned.
    ''' </summary>
    Private Shared Function GetHandlers(sd As DbListObject, eventType As DbHandlerInfo.DbEventType, columnName As String) As IList(Of DbHandlerInfo)
        Return GetHandlers(sd, eventType, columnName, Nothing)
    End Function

    ''' <summary>
    ''' A handler matches when its event type is equal and its ColumnName is empty (it applies to
    ''' all columns) or equals the column, ignoring case. Handlers with IsCorrect False are skipped.
    ''' When a context is given, handlers whose filled command text is unusable are dropped as well;
    ''' only the context menu passes one.
    ''' </summary>
    Private Shared Function GetHandlers(sd As DbListObject, eventType As DbHandlerInfo.DbEventType, columnName As String, context As ListObjectContext) As IList(Of DbHandlerInfo)
        Dim result As New List(Of DbHandlerInfo)

        ' The incoming name is replaced through HeaderTranslations before matching, because
        ' handler ColumnName values are compared against the translated name.
        If Not String.IsNullOrEmpty(columnName) AndAlso
            sd.HeaderTranslations.ContainsKey(columnName) Then

            columnName = sd.HeaderTranslations(columnName)
        End If

        Dim values As IDictionary(Of String, Object) = Nothing
        For Each handler As DbHandlerInfo In sd.Handlers
            With handler
                If (.EventType = eventType) Then
                    If String.IsNullOrEmpty(.ColumnName) OrElse
                        String.Equals(.ColumnName, columnName, StringComparison.CurrentCultureIgnoreCase) Then
                        If Not handler.IsCorrect Then
                            Continue For
                        End If

                        If (Not context Is Nothing) Then
                            ' The context values are built lazily and only once, then shared by
                            ' all later handlers in the loop. They are built with the translated
                            ' column name and the event type's name.
                            If values Is Nothing Then values = GetEventContextValues(sd, context, columnName, eventType.ToString())
                            If Not IsHandlerExecutable(handler, values) Then
                                Continue For
                            End If
                        End If

                        result.Add(handler)
                    End If
                End If
            End With
        Next
        Return result
    End Function

    ''' <summary>
    ''' Resolves an event to at most one handler. With two or more matches, a single column-specific
    ''' handler wins over the generic ones. For example, a generic handler A plus a handler B on
    ''' this column gives B. Two column-specific handlers, or only generic ones, show a warning and
    ''' return Nothing, so the action is skipped.
    ''' </summary>
    Private Shared Function GetHandler(sd As DbListObject, eventType As DbHandlerInfo.DbEventType, columnName As String) As DbHandlerInfo
        Dim handlers As IList(Of DbHandlerInfo) = GetHandlers(sd, eventType, columnName)
        Select Case handlers.Count
            Case 0
                Return Nothing
            Case 1
                Return handlers(0)
        End Select

        Dim handler_specific As DbHandlerInfo = Nothing
        Dim specific As Boolean = True
        Dim sb As New StringBuilder()
        For i As Integer = 0 To handlers.Count - 1
            With handlers(i)
                ' Counts the column-specific candidates: the first one is kept, and a second one
                ' clears specific so that neither is chosen.
                If Not String.IsNullOrEmpty(.ColumnName) Then
                    If (handler_specific Is Nothing) Then
                        handler_specific = handlers(i)
                    Else
                        specific = False
                    End If
                End If
                ' Every candidate's query object name is collected, so the warning lists all
                ' conflicting handlers.
                sb.AppendLine(.HandlerQueryObject)
            End With
        Next

        If specific AndAlso Not (handler_specific Is Nothing) Then
            Return handler_specific
        End If

        MsgBox(LocalizationManager.GetString("The cell has more than one {0} handler:\r\n{1}\r\n{0} action skipped.", eventType.ToString(), sb.ToString()), MsgBoxStyle.Exclamation)
        Return Nothing
    End Function

    ''' <summary>
    ''' Finds a handler by event name, column and query object name, all compared ordinally ignoring
    ''' case. The first loop looks for a handler bound to this exact column; only when none exists
    ''' does the second loop accept a generic handler with an empty ColumnName. The first match in
    ''' sd.Handlers order wins.
    ''' </summary>
    Private Shared Function GetHandler(sd As DbListObject, eventName As String, columnName As String, handlerName As String) As DbHandlerInfo
        For Each handler As DbHandlerInfo In sd.Handlers
            With handler
                If (String.Equals(.EventName, eventName, StringComparison.OrdinalIgnoreCase) And
                    String.Equals(.ColumnName, columnName, StringComparison.OrdinalIgnoreCase) And
                    String.Equals(.HandlerQueryObject, handlerName, StringComparison.OrdinalIgnoreCase)) Then
                    Return handler
                End If
            End With
        Next

        For Each handler As DbHandlerInfo In sd.Handlers
            With handler
                If (String.Equals(.EventName, eventName, StringComparison.OrdinalIgnoreCase) And
                    String.IsNullOrEmpty(.ColumnName) And
                    String.Equals(.HandlerQueryObject, handlerName, StringComparison.OrdinalIgnoreCase)) Then
                    Return handler
                End If
            End With
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The base parameter set starts from the worksheet's named cell values. Entries from
    ''' sd.CommandValues then overwrite any equal keys. The table and event names are added last
    ''' under both the joined and the underscored key spelling, so templates can use either form.
    ''' </summary>
    Friend Shared Function GetEventContextBaseValues(sd As DbListObject, context As ListObjectContext, eventName As String) As IDictionary(Of String, Object)
        Dim result As IDictionary(Of String, Object) = DbNamedCells.GetContextValues(context.Worksheet)

        ' values
        For Each pair As KeyValuePair(Of String, Object) In sd.CommandValues
            result(pair.Key) = pair.Value
        Next

        ' The table name is the server's canonical form of the table's query object, not the name
        ' as the user typed it.
        Dim tname As String = sd.Connection.Provider.Server.GetCanonicObject(sd.QueryObject)
        result("tablename") = tname
        result("eventname") = eventName

        result("table_name") = tname
        result("event_name") = eventName

        Return result
    End Function

    ''' <summary>
    ''' Two steps: the table-wide base values first, then the cell and row values layered on top by
    ''' the next overload.
    ''' </summary>
    Friend Shared Function GetEventContextValues(sd As DbListObject, context As ListObjectContext, columnName As String, eventName As String) As IDictionary(Of String, Object)
        Dim values As IDictionary(Of String, Object) = GetEventContextBaseValues(sd, context, eventName)
        Return GetEventContextValues(sd, context, columnName, values)
    End Function

    ''' <summary>
    ''' The values are copied into a case-insensitive dictionary, so the caller's dictionary is
    ''' never changed and keys such as CellValue and cellvalue are the same. The base set is
    ''' returned unchanged when there is no column, no list object, or the context's list object is
    ''' not sd's table.
    ''' </summary>
    Friend Shared Function GetEventContextValues(sd As DbListObject, context As ListObjectContext, columnName As String, values As IDictionary(Of String, Object)) As IDictionary(Of String, Object)
        values = New Dictionary(Of String, Object)(values, StringComparer.OrdinalIgnoreCase)
        If String.IsNullOrEmpty(columnName) OrElse context.ListObject Is Nothing OrElse context.ListObjectName <> sd.ListObject.Name Then
            Return values
        End If

        ' The converter is created once and cached on the context, so later calls with the same
        ' context reuse it.
        If context.ValueConverter Is Nothing Then
            context.ValueConverter = New dbValidationValueConverter(sd)
        End If

        ' value
        Dim cellValue As Object = context.CellValue
        ' The raw cell value is passed through the converter's GetIdFromName for the cell's column
        ' before it becomes a parameter.
        cellValue = context.ValueConverter.GetIdFromName(context.ListObjectCellColumn, cellValue)
        Dim column As DbFieldInfo = Nothing
        ' Date and time formatting applies only when the column is a known field of the table and
        ' the value is not Nothing.
        If Not (cellValue Is Nothing) AndAlso sd.TryGetFieldByName(columnName, column) Then
            cellValue = FormatDateTimeValue(cellValue, column.ExcelDataType)
        End If

        ' When no translation exists, the column name is used as it stands.
        Dim translatedName As String = Nothing
        If Not sd.HeaderTranslations.TryGetValue(columnName, translatedName) Then
            translatedName = columnName
        End If

        ' formula
        Dim cellFormula As Object = context.CellFormula

        ' address
        Dim cellAddress As String = context.Cell.AddressLocal(False, False)

        values("columnname") = translatedName
        values("cellvalue") = cellValue
        values("cellformula") = cellFormula
        values("celladdress") = cellAddress

        values("column_name") = translatedName
        values("cell_value") = cellValue
        values("cell_formula") = cellFormula
        values("cell_address") = cellAddress

        ' rowIndex is the last row of the row-values array, and columnOffset turns a 1-based
        ' column number into an array index. With a 1-based array the offset is 0. With a 0-based
        ' array it is -1, so column 3 reads index 2.
        Dim valueArray As Object(,) = context.ListObjectCellRowValues
        Dim rowIndex As Integer = valueArray.GetUpperBound(0)
        Dim columnOffset As Integer = valueArray.GetLowerBound(1) - 1
        ' Formula values whose Item2 is True are placed into the row array before conversion, so
        ' the parameters show those values even though the sheet cells are not written yet.
        If context.FormulaValues.Count > 0 Then
            For Each pair As KeyValuePair(Of Integer, Tuple(Of Object, Boolean)) In context.FormulaValues
                If pair.Value.Item2 Then
                    valueArray(rowIndex, pair.Key) = pair.Value.Item1
                End If
            Next
        End If

        ' The converter adjusts the whole row in place before the column values are read from it.
        context.ValueConverter.UpdateDataValues(valueArray, rowIndex)

        ' Each table column is added as a parameter under its own name, taking its value from the
        ' prepared row. Columns whose stored number is 0 are skipped.
        For Each pair As KeyValuePair(Of String, Integer) In sd.ColumnNumbers
            If (pair.Value <> 0) Then
                values(pair.Key) = valueArray(rowIndex, pair.Value + columnOffset)
            End If
        Next
        Return values

    End Function

    ''' <summary>
    ''' Values stored as Double are read as OLE Automation dates. A negative value or one above the
    ''' upper limit is returned untouched rather than converted. Types other than Double and
    ''' DateTime also pass through unchanged, as do all other column types.
    ''' </summary>
    Private Shared Function FormatDateTimeValue(value As Object, excelDataType As DbExcelType) As Object
        If (value Is Nothing) Then Return Nothing
        Select Case excelDataType
            Case DbExcelType.DateTime
                Dim dt As DateTime
                If (TypeOf value Is Double) Then
                    Dim tmp As Double = CDbl(value)
                    If (tmp < 0) OrElse (tmp > 2958465) Then
                        Return value
                    End If
                    dt = DateTime.FromOADate(tmp)
                ElseIf (TypeOf value Is DateTime) Then
                    dt = CDate(value)
                Else
                    Return value
                End If
                ' When the date part is the OLE Automation zero day, which is what FromOADate
                ' returns for values below 1, the value is moved one day forward before
                ' formatting.
                If dt.Date = #12/30/1899# Then
                    dt = dt.AddDays(1)
                End If
                ' The colons are escaped and the invariant culture is used, so the text is always
                ' yyyy-MM-dd HH:mm:ss whatever the user's separators are.
                Return dt.ToString("yyyy-MM-dd HH\:mm\:ss", CultureInfo.InvariantCulture)
            Case DbExcelType.Time
                Dim ts As TimeSpan
                If (TypeOf value Is Double) Then
                    Dim tmp As Double = CDbl(value)
                    If (tmp < 0) OrElse (tmp > 2958465) Then
                        Return value
                    End If
                    ' For a Time column only the fraction of the day is used. For example, 0.75
                    ' gives a TimeOfDay of 18 hours, which is formatted as 18:00:00.
                    ts = DateTime.FromOADate(tmp).TimeOfDay
                ElseIf (TypeOf value Is DateTime) Then
                    ts = CDate(value).TimeOfDay
                Else
                    Return value
                End If
                ' On a TimeSpan, hh is the hours component, and TimeOfDay is always under 24
                ' hours, so the result is a 24-hour hh:mm:ss string.
                Return ts.ToString("hh\:mm\:ss", CultureInfo.InvariantCulture)
            Case DbExcelType.Date
                Dim dt As DateTime
                If (TypeOf value Is Double) Then
                    Dim tmp As Double = CDbl(value)
                    If (tmp < 0) OrElse (tmp > 2958465) Then
                        Return value
                    End If
                    dt = DateTime.FromOADate(tmp)
                ElseIf (TypeOf value Is DateTime) Then
                    dt = CDate(value)
                Else
                    Return value
                End If
                Return dt.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
            Case Else
                Return value
        End Select
    End Function

    ''' <summary>
    ''' Runs one handler. Refresh handlers and separators are handled first. A Reload target must
    ''' then save pending changes. The command is filled from the cell context, and a selection
    ''' change that yields the same command text as last time is skipped. The work then goes to a
    ''' macro, a command, or an output-specific runner. Only the refresh, separator, macro, command
    ''' and worksheet paths can return True; SelectionChange uses that result to reselect the cell.
    ''' </summary>
    Private Shared Function RunQuery(sd As DbListObject, handler As DbHandlerInfo, context As ListObjectContext, columnName As String, ByRef reloadQuery As Boolean, skipWindowsActivate As Boolean) As Boolean
        If (handler.HandlerType.IsRunRefresh) Then
            ' refresh all
            ReloadSheets(sd, handler)
            Return True
        End If

        If (handler.HandlerType.IsMenuSeparator) Then
            Return True
        End If

        ' CheckAndSaveChanges runs before anything else, so a reload never discards unsaved edits.
        ' If it returns False, nothing runs.
        If (handler.TargetOutput = DbHandlerInfo.DbTargetOutput.Reload) AndAlso
            Not DbDataTable.CheckAndSaveChanges(sd) Then

            Return False
        End If

        ' execute selected handler.
        Dim values As IDictionary(Of String, Object) = GetEventContextValues(sd, context, columnName, handler.EventName)
        Dim command As DbConnectedObjectInfo = handler.HandlerConnectedObject
        If command Is Nothing Then Return False
        ' set values
        command.SetCommandValues(values)

        ' Moving the selection often produces the same filled command text, for example when the
        ' handler uses only a column whose value does not change between the two cells. In that
        ' case the handler is not run again. LastCommandText is stored on the handler itself.
        If (handler.EventType = DbHandlerInfo.DbEventType.SelectionChange) Then
            If String.Equals(command.CommandText, handler.LastCommandText, StringComparison.Ordinal) Then
                Return False
            Else
                handler.LastCommandText = command.CommandText
            End If
        End If

        If (handler.HandlerType.IsRunMacro) Then
            RunMacro(sd, handler)
            Return True
        End If

        If (handler.HandlerType.IsRunCmd) Then
            RunCmd(sd, handler)
            Return True
        End If

        ' MsgBox, Reload, SaveAs, TaskPane, None and Popup all go to RunPopupQuery, which branches
        ' on TargetOutput again. All of them return False, so SelectionChange does not reselect
        ' the cell after them.
        Select Case handler.TargetOutput
            Case DbHandlerInfo.DbTargetOutput.Worksheet
                Return RunSheetQuery(sd, handler, values, skipWindowsActivate)
            Case DbHandlerInfo.DbTargetOutput.MsgBox,
                DbHandlerInfo.DbTargetOutput.Reload,
                DbHandlerInfo.DbTargetOutput.SaveAs,
                DbHandlerInfo.DbTargetOutput.TaskPane,
                DbHandlerInfo.DbTargetOutput.None,
                DbHandlerInfo.DbTargetOutput.Popup
                RunPopupQuery(sd, handler, values, reloadQuery)
                Return False
            Case DbHandlerInfo.DbTargetOutput.Browser
                RunHttpQuery(handler)
                Return False
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Shows the load dialog for the workbook, with its sheet list preset from the handler's target
    ''' names. Names are split on spaces, and names in single quotes are kept whole.
    ''' </summary>
    Private Shared Sub ReloadSheets(sd As DbListObject, handler As DbHandlerInfo)
        Using test As New Forms.FormSaveLoad
            test.DialogMode = Forms.FormSaveLoad.FormSaveLoadMode.Load
            test.Workbook = sd.Workbook
            AddTerms(test.Sheets, handler.TargetWorkSheetName, " "c, "'")
            test.ShowDialog()
        End Using
    End Sub

    ''' <summary>
    ''' Splits value into terms on separator outside delimiter pairs; a quoted part is added as a
    ''' single term with its spaces kept. For example, "Sheet1 'My Sheet' Sheet3" yields Sheet1, My
    ''' Sheet and Sheet3. An unclosed quote takes the rest of the string as one term. A Nothing
    ''' delimiter means a plain split. Because list is a set, repeated names are stored once.
    ''' </summary>
    Private Shared Sub AddTerms(list As ISet(Of String), value As String, separator As Char, delimiter As String)
        If Not String.IsNullOrEmpty(value) Then
            Dim index As Integer = 0
            ' next_index is the position of the next opening delimiter. Text before it is split on
            ' the separator, and the quoted text after it is taken whole.
            Dim next_index As Integer = If(delimiter Is Nothing, -1, value.IndexOf(delimiter, StringComparison.Ordinal))
            While next_index >= 0
                If (next_index > index) Then
                    Dim macro_args() As String = value.Substring(index, next_index - index).Trim().Split(New Char() {separator}, StringSplitOptions.RemoveEmptyEntries)
                    For Each macro_arg As String In macro_args
                        list.Add(macro_arg)
                    Next
                End If
                index = next_index + 1
                next_index = value.IndexOf(delimiter, index, StringComparison.Ordinal)
                ' When a closing delimiter is found, the text between the two delimiters is added
                ' as it stands (untrimmed) and the search moves on to the next opening quote.
                If next_index > 0 Then
                    list.Add(value.Substring(index, next_index - index))
                    index = next_index + 1
                    next_index = value.IndexOf("'"c, index)
                Else
                    list.Add(value.Substring(index))
                    index = value.Length
                    Exit While
                End If
            End While
            ' Whatever follows the last quoted part, or the whole string when there are no quotes,
            ' is split on the separator. Empty entries are dropped.
            If (index < value.Length) Then
                Dim macro_args() As String = value.Substring(index, value.Length - index).Trim().Split(New Char() {separator}, StringSplitOptions.RemoveEmptyEntries)
                For Each macro_arg As String In macro_args
                    list.Add(macro_arg)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Application.Run takes the macro's arguments as separate optional parameters, so each count
    ''' from 0 to 30 has its own call. A longer list is rejected without running anything. COM
    ''' errors and wrong argument counts are turned into errorMessage and False; other exceptions
    ''' propagate to the caller. errorMessage is not touched on success.
    ''' </summary>
    Public Shared Function ExecuteMacro(app As Excel.Application, name As String, p As IList(Of String), ByRef errorMessage As String) As Boolean
        Try
            Select Case p.Count
                Case 0
                    app.Run(name)
                Case 1
                    app.Run(name, p(0))
                Case 2
                    app.Run(name, p(0), p(1))
                Case 3
                    app.Run(name, p(0), p(1), p(2))
                Case 4
                    app.Run(name, p(0), p(1), p(2), p(3))
                Case 5
                    app.Run(name, p(0), p(1), p(2), p(3), p(4))
                Case 6
                    app.Run(name, p(0), p(1), p(2), p(3), p(4), p(5))
                Case 7
                    app.Run(name, p(0), p(1), p(2), p(3), p(4), p(5), p(6))
                Case 8
                    app.Run(name, p(0), p(1), p(2), p(3), p(4), p(5), p(6), p(7))
                Case 9
                    app.Run(name, p(0), p(1), p(2), p(3), p(4), p(5), p(6), p(7), p(8))
                Case 10
                    app.Run(name, p(0), p(1), p(2), p(3), p(4), p(5), p(6), p(7), p(8), p(9))
                Case 11
                    app.Run(name, p(0), p(1), p(2), p(3), p(4), p(5), p(6), p(7), p(8), p(9), p(10))
                Case 12
                    app.Run(name, p(0), p(1), p(2), p(3), p(4), p(5), p(6), p(7), p(8), p(9), p(10), p(11))
                Case 13
                    app.Run(name, p(0), p(1), p(2), p(3), p(4), p(5), p(6), p(7), p(8), p(9), p(10), p(11), p(12))
                Case 14
                    app.Run(name, p(0), p(1), p(2), p(3), p(4), p(5), p(6), p(7), p(8), p(9), p(10), p(11), p(12), p(13))
                Case 15
                    app.Run(name, p(0), p(1), p(2), p(3), p(4), p(5), p(6), p(7), p(8), p(9), p(10), p(11), p(12), p(13), p(14))
                Case 16
                    app.Run(name, p(0), p(1), p(2), p(3), p(4), p(5), p(6), p(7), p(8), p(9), p(10), p(11), p(12), p(13), p(14), p(15))
                Case 17
                    app.Run(name, p(0), p(1), p(2), p(3), p(4), p(5), p(6), p(7), p(8), p(9), p(10), p(11), p(12), p(13), p(14), p(15), p(16))
                Case 18
                    app.Run(name, p(0), p(1), p(2), p(3), p(4), p(5), p(6), p(7), p(8), p(9), p(10), p(11), p(12), p(13), p(14), p(15), p(16), p(17))
                Case 19
                    app.Run(name, p(0), p(1), p(2), p(3), p(4), p(5), p(6), p(7), p(8), p(9), p(10), p(11), p(12), p(13), p(14), p(15), p(16), p(17), p(18))
                Case 20
                    app.Run(name, p(0), p(1), p(2), p(3), p(4), p(5), p(6), p(7), p(8), p(9), p(10), p(11), p(12), p(13), p(14), p(15), p(16), p(17), p(18), p(19))
                Case 21
                    app.Run(name, p(0), p(1), p(2), p(3), p(4), p(5), p(6), p(7), p(8), p(9), p(10), p(11), p(12), p(13), p(14), p(15), p(16), p(17), p(18), p(19), p(20))
                Case 22
                    app.Run(name, p(0), p(1), p(2), p(3), p(4), p(5), p(6), p(7), p(8), p(9), p(10), p(11), p(12), p(13), p(14), p(15), p(16), p(17), p(18), p(19), p(20), p(21))
                Case 23
                    app.Run(name, p(0), p(1), p(2), p(3), p(4), p(5), p(6), p(7), p(8), p(9), p(10), p(11), p(12), p(13), p(14), p(15), p(16), p(17), p(18), p(19), p(20), p(21), p(22))
                Case 24
                    app.Run(name, p(0), p(1), p(2), p(3), p(4), p(5), p(6), p(7), p(8), p(9), p(10), p(11), p(12), p(13), p(14), p(15), p(16), p(17), p(18), p(19), p(20), p(21), p(22), p(23))
                Case 25
                    app.Run(name, p(0), p(1), p(2), p(3), p(4), p(5), p(6), p(7), p(8), p(9), p(10), p(11), p(12), p(13), p(14), p(15), p(16), p(17), p(18), p(19), p(20), p(21), p(22), p(23), p(24))
                Case 26
                    app.Run(name, p(0), p(1), p(2), p(3), p(4), p(5), p(6), p(7), p(8), p(9), p(10), p(11), p(12), p(13), p(14), p(15), p(16), p(17), p(18), p(19), p(20), p(21), p(22), p(23), p(24), p(25))
                Case 27
                    app.Run(name, p(0), p(1), p(2), p(3), p(4), p(5), p(6), p(7), p(8), p(9), p(10), p(11), p(12), p(13), p(14), p(15), p(16), p(17), p(18), p(19), p(20), p(21), p(22), p(23), p(24), p(25), p(26))
                Case 28
                    app.Run(name, p(0), p(1), p(2), p(3), p(4), p(5), p(6), p(7), p(8), p(9), p(10), p(11), p(12), p(13), p(14), p(15), p(16), p(17), p(18), p(19), p(20), p(21), p(22), p(23), p(24), p(25), p(26), p(27))
                Case 29
                    app.Run(name, p(0), p(1), p(2), p(3), p(4), p(5), p(6), p(7), p(8), p(9), p(10), p(11), p(12), p(13), p(14), p(15), p(16), p(17), p(18), p(19), p(20), p(21), p(22), p(23), p(24), p(25), p(26), p(27), p(28))
                Case 30
                    app.Run(name, p(0), p(1), p(2), p(3), p(4), p(5), p(6), p(7), p(8), p(9), p(10), p(11), p(12), p(13), p(14), p(15), p(16), p(17), p(18), p(19), p(20), p(21), p(22), p(23), p(24), p(25), p(26), p(27), p(28), p(29))
                Case Else
                    errorMessage = "The procedure has over 30 parameters"
                    Return False
            End Select
        Catch e As COMException
            errorMessage = e.Message
            Return False
        Catch e As System.Reflection.TargetParameterCountException
            errorMessage = e.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Parses the command text into a procedure name and string arguments, opens the workbook named
    ''' in the procedure when it is not already open, and runs it. Parse or run failures are shown
    ''' together with the full command text; nothing is returned to the caller.
    ''' </summary>
    Private Shared Sub RunMacro(sd As DbListObject, handler As DbHandlerInfo)
        Dim command As DbConnectedObjectInfo = handler.HandlerConnectedObject

        Dim name As String = Nothing
        Dim p As New List(Of String)
        Dim errorMessage As String = Nothing
        If Not TextParser.ParseProcedureParameters(command.CommandText, name, p) Then
            errorMessage = LocalizationManager.GetString("The procedure text cannot be parsed")
            MsgBox(command.CommandText + vbCr + vbCr + errorMessage, MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly)
            Return
        End If

        ' The macro's workbook is opened first, so it is loaded by the time Application.Run is
        ' called with the qualified name.
        OpenMacroWorkbook(sd.Workbook, name)

        If Not ExecuteMacro(sd.Application, name, p, errorMessage) Then
            MsgBox(command.CommandText + vbCr + vbCr + errorMessage, MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly)
        End If
    End Sub

    ''' <summary>
    ''' Extracts the workbook part of a qualified macro name. For example, Tools.xlsm!Main gives
    ''' Tools.xlsm, and 'My Tools.xlsm'!Main gives My Tools.xlsm, because the text between the
    ''' leading quote and the quote before the exclamation mark is taken. It returns Nothing when
    ''' there is no exclamation mark, or when the name starts with a quote but lacks the closing
    ''' quote before it.
    ''' </summary>
    Private Shared Function GetMacroWorkbook(macro As String) As String
        If String.IsNullOrEmpty(macro) Then Return Nothing

        Dim index As Integer = macro.IndexOf("!"c)
        If (index < 0) Then Return Nothing

        If Not macro.StartsWith("'", StringComparison.Ordinal) Then
            Return macro.Substring(0, macro.IndexOf("!"c))
        End If

        Dim index2 As Integer = macro.IndexOf("'!", StringComparison.Ordinal)
        If (index2 < 0) Then Return Nothing

        Return macro.Substring(1, macro.IndexOf("'!", StringComparison.Ordinal) - 1)
    End Function

    ''' <summary>
    ''' Nothing is done when the macro names no workbook, or when a workbook with that file name is
    ''' already open. A name that does not exist as given is looked up relative to the calling
    ''' workbook's folder. If that name cannot be combined into a path, or if Excel fails to open
    ''' the file, the method returns quietly and Run reports the error later.
    ''' </summary>
    Private Shared Sub OpenMacroWorkbook(wb As Excel.Workbook, macro As String)
        Dim macroWorkbook As String = GetMacroWorkbook(macro)
        If Not String.IsNullOrEmpty(macroWorkbook) AndAlso
            ExcelFunctions.FindWorkbook(wb.Application, IO.Path.GetFileName(macroWorkbook)) Is Nothing Then

            If Not IO.File.Exists(macroWorkbook) Then
                Try
                    macroWorkbook = IO.Path.Combine(wb.Path, macroWorkbook)
                Catch e As ArgumentException
                    Return
                End Try
            End If

            If IO.File.Exists(macroWorkbook) Then
                Try
                    wb.Application.Workbooks.Open(macroWorkbook)
                Catch e As COMException
                    ' ignore
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs the filled command text through ExecuteHelper, passing the workbook's folder. A failure
    ''' is shown together with the command text.
    ''' </summary>
    Private Shared Sub RunCmd(sd As DbListObject, handler As DbHandlerInfo)
        Dim command As DbConnectedObjectInfo = handler.HandlerConnectedObject

        Dim errorMessage As String = Nothing

        If Not ExecuteHelper.ExecuteCmd(command.CommandText, sd.Workbook.Path, errorMessage) Then
            MsgBox(command.CommandText + vbCr + vbCr + errorMessage, MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly)
        End If
    End Sub

    ''' <summary>
    ''' Runs a handler whose output is not a worksheet. When IsConfirmParameters is set, the user
    ''' may edit the parameters first, and cancelling stops here. The code then branches on
    ''' TargetOutput: Reload copies a result row into the table's parameters, MsgBox shows one
    ''' value, None executes without a result, SaveAs writes to a file, and Popup and TaskPane go
    ''' through the shared async query.
    ''' </summary>
    Private Shared Sub RunPopupQuery(sd As DbListObject, handler As DbHandlerInfo, values As IDictionary(Of String, Object), ByRef reloadQuery As Boolean)

        Dim cmd As DbConnectedObjectInfo = handler.HandlerConnectedObject

        If handler.IsConfirmParameters AndAlso Not cmd.EditParameters(False) Then
            Return
        End If

        If (cmd.Connection.Provider.Server.ServerType = DbServerType.SqlServer) Then
            Dim cmdText As String = cmd.CommandText
            If Not String.IsNullOrEmpty(cmdText) Then
                ' On SQL Server, login statements switch the command's connection to the master
                ' database before they run.
                If cmdText.StartsWith("CREATE LOGIN ", StringComparison.OrdinalIgnoreCase) OrElse
                   cmdText.StartsWith("ALTER LOGIN ", StringComparison.OrdinalIgnoreCase) OrElse
                   cmdText.StartsWith("DROP LOGIN ", StringComparison.OrdinalIgnoreCase) Then

                    cmd.Connection.Database = "master"
                End If
            End If
        End If

        ' Reload runs the command and copies the first result row into the table's parameters.
        ' Only columns whose names already exist in CommandValues are copied, and DBNull becomes
        ' Nothing. reloadQuery is set before the row check, so the caller reloads even when no row
        ' comes back.
        If handler.TargetOutput = DbHandlerInfo.DbTargetOutput.Reload Then
            Using dt As New DataTable()
                dt.Locale = CultureInfo.InvariantCulture
                Dim excelApp As Excel.Application = sd.Application
                ' The wait cursor is restored in Finally, so it also comes back when loading fails
                ' or the method returns early.
                excelApp.Cursor = Excel.XlMousePointer.xlWait
                Try
                    If Not DbLoader.LoadDataToDataTable(cmd, dt) Then
                        DbLoader.ShowLastMessage()
                        Return
                    End If
                Finally
                    excelApp.Cursor = Excel.XlMousePointer.xlDefault
                End Try

                reloadQuery = True
                If dt.Rows.Count = 0 Then Return
                For Each col As DataColumn In dt.Columns
                    If (sd.CommandValues.ContainsKey(col.ColumnName)) Then
                        sd(col.ColumnName) = If(IsDBNull(dt.Rows(0)(col)), Nothing, dt.Rows(0)(col))
                    End If
                Next
            End Using
            Return
        End If

        If (handler.TargetOutput = DbHandlerInfo.DbTargetOutput.MsgBox) Then
            Using dt As New DataTable()
                dt.Locale = CultureInfo.InvariantCulture
                Dim excelApp As Excel.Application = sd.Application
                excelApp.Cursor = Excel.XlMousePointer.xlWait
                Try
                    If Not DbLoader.LoadDataToDataTable(cmd, dt) Then
                        DbLoader.ShowLastMessage()
                        Return
                    End If
                Finally
                    excelApp.Cursor = Excel.XlMousePointer.xlDefault
                End Try
                ' An empty result, or a DBNull in the first cell, shows the text Ok. Otherwise the
                ' first column of the first row is shown.
                If (dt.Rows.Count = 0) OrElse IsDBNull(dt.Rows(0)(0)) Then
                    MsgBox("Ok")
                Else
                    MsgBox(dt.Rows(0)(0))
                End If
            End Using
            Return
        End If

        If handler.TargetOutput = DbHandlerInfo.DbTargetOutput.None Then
            Dim excelApp As Excel.Application = sd.Application
            excelApp.Cursor = Excel.XlMousePointer.xlWait
            Try
                ' The command text runs as a non-query with no extra parameters, and only a
                ' failure is reported to the user.
                If Not DbLoader.ExecuteNonQuery(cmd.Connection, cmd.CommandText, Nothing) Then
                    DbLoader.ShowLastMessage()
                End If
            Finally
                excelApp.Cursor = Excel.XlMousePointer.xlDefault
            End Try
            Return
        End If

        Dim fn As String
        ' For SaveAs, TargetWorkSheetName is used as the target file name rather than as a sheet
        ' name.
        If (handler.TargetOutput = DbHandlerInfo.DbTargetOutput.SaveAs) Then
            fn = handler.TargetWorkSheetName
            DbSaveAs.SaveQueryDataAs(cmd, fn)
            Return
        End If

        Dim cmdname As String
        ' The query's display name is the connected object's TranslatedName, with {key}
        ' placeholders filled from the context values.
        With cmd
            If .ObjectType.IsDbCode OrElse .ObjectType.IsHttp OrElse .ObjectType.IsText Then
                cmdname = ExpandHandlerName(.TranslatedName, values)
            Else
                cmdname = ExpandHandlerName(.TranslatedName, values)
            End If
        End With

        ' Selection changes use RunLastQuery, and every other event uses RunQuery with a flag
        ' telling whether the event was a double click. The handler's task pane and transpose
        ' settings are passed to both.
        If (handler.EventType = DbHandlerInfo.DbEventType.SelectionChange) Then
            AsyncQuery.RunLastQuery(sd.ListObject, handler.HandlerQueryObject, cmdname, cmd, handler.IsTaskPane, True, True, handler.TargetTranspose)
        Else
            Dim doubleClick As Boolean = (handler.EventType = DbHandlerInfo.DbEventType.DoubleClick)
            AsyncQuery.RunQuery(sd.ListObject, handler.HandlerQueryObject, cmdname, cmd, handler.IsTaskPane, doubleClick, False, handler.TargetTranspose)
        End If
    End Sub

    ''' <summary>
    ''' Hands the filled command text to Process.Start, which lets the shell open it, for example a
    ''' URL in the default browser. A missing file or a missing handler for the target is ignored
    ''' silently.
    ''' </summary>
    Private Shared Sub RunHttpQuery(handler As DbHandlerInfo)
        Dim cmd As DbConnectedObjectInfo = handler.HandlerConnectedObject
        Try
            Process.Start(cmd.CommandText)
        Catch ex As System.ComponentModel.Win32Exception
            ' ignore
        Catch ex As System.IO.FileNotFoundException
            ' ignore
        End Try
    End Sub

    ''' <summary>
    ''' Replaces every occurrence of {key} for each value, matching the key ignoring case; Nothing
    ''' becomes an empty string. For example, Orders of {id} with id = 42 becomes Orders of 42. Text
    ''' that ends with a midnight time has every " 00:00:00" or " 0:00:00" removed. Values are
    ''' applied in dictionary order, so a value that contains another key's placeholder may be
    ''' expanded by a later pair.
    ''' </summary>
    Friend Shared Function ExpandHandlerName(handlerName As String, values As IDictionary(Of String, Object)) As String
        Dim result As String = handlerName
        For Each pair As KeyValuePair(Of String, Object) In values
            Dim findKey As String = "{" + pair.Key + "}"
            Dim index As Integer = result.IndexOf(findKey, StringComparison.OrdinalIgnoreCase)
            If (index >= 0) Then
                Dim s As String = If(pair.Value Is Nothing, "", pair.Value.ToString())
                If (s.EndsWith(" 00:00:00", StringComparison.Ordinal)) Then
                    s = s.Replace(" 00:00:00", "")
                ElseIf (s.EndsWith(" 0:00:00", StringComparison.Ordinal)) Then
                    s = s.Replace(" 0:00:00", "")
                End If

                Do
                    result = result.Remove(index, findKey.Length)
                    result = result.Insert(index, s)
                    ' The search resumes after the inserted text, so a value that contains its own
                    ' placeholder cannot cause an endless loop.
                    index = result.IndexOf(findKey, index + s.Length, StringComparison.OrdinalIgnoreCase)
                Loop While (index >= 0)

            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Shows a handler's result as a table on a worksheet. The target is _NEW, _SELF or the current
    ''' sheet's name, a sheet still to be created, or an existing sheet. An existing table for the
    ''' same object is reloaded with the merged values; otherwise a new table is inserted. Unless
    ''' skipWindowsActivate is set, the result sheet is then shown. It returns False when a
    ''' selection change was skipped or the parameter dialog was cancelled.
    ''' </summary>
    Friend Shared Function RunSheetQuery(sd As DbListObject, handler As DbHandlerInfo,
                                         values As IDictionary(Of String, Object),
                                         skipWindowsActivate As Boolean) As Boolean
        Dim wb As Excel.Workbook = sd.Workbook
        Dim ws As Excel.Worksheet = sd.Worksheet
        Dim excelApp As Excel.Application = ws.Application
        Dim previousSheetName As String = ExcelFunctions.GetSheetName(excelApp.ActiveSheet)

        Dim listObject As DbListObject = Nothing
        Dim targetWorksheet As Excel.Worksheet = Nothing

        ' The target name is uppercased so that the keywords _NEW and _SELF match in any case.
        Dim targetName As String = UCase(handler.TargetWorkSheetName)

        ' _NEW reuses a table for the handler's object anywhere in the workbook. Only when none
        ' exists is a new sheet added after the current one.
        If (targetName = "_NEW") Then
            listObject = DbListObjects.FindDbListObject(sd.Connection, handler.HandlerObjectInfo, wb)
            If (listObject Is Nothing) Then
                targetWorksheet = wb.Worksheets.Add(, ws, , Excel.XlSheetType.xlWorksheet)
            End If
        ElseIf (targetName = "_SELF") OrElse
                (targetName = ws.Name) Then
            listObject = DbListObjects.FindDbListObject(sd.Connection, handler.HandlerObjectInfo, ws)
            If (listObject Is Nothing) Then
                listObject = DbListObjects.FindLastDbListObject(sd.Connection, ws)
                If (listObject Is Nothing) Then targetWorksheet = ws
            End If
        ElseIf Not ExcelFunctions.WorksheetExists(wb, handler.TargetWorkSheetName) Then
            targetWorksheet = wb.Worksheets.Add(, ws, , Excel.XlSheetType.xlWorksheet)
            Try
                targetWorksheet.Name = handler.TargetWorkSheetName
            Catch ex As COMException
                ' ignore
            End Try
        Else
            targetWorksheet = wb.Worksheets(handler.TargetWorkSheetName)
            listObject = DbListObjects.FindDbListObject(sd.Connection, handler.HandlerObjectInfo, targetWorksheet)
            If (listObject Is Nothing) Then
                listObject = DbListObjects.FindLastDbListObject(sd.Connection, targetWorksheet)
            End If
        End If

        ' When a table was found, its worksheet becomes the target, even if it is not the sheet
        ' named by the handler.
        If Not (listObject Is Nothing) Then
            targetWorksheet = listObject.Worksheet
        End If

        ' Reloading in place happens only when the found table shows the same object (schema, name
        ' and type). Otherwise a new table is inserted at the found table's top-left cell, or at
        ' the address of the source table's top-left cell on the target sheet.
        If Not (listObject Is Nothing) AndAlso DbObjectInfo.EqualSchemaNameType(listObject, handler.HandlerObjectInfo) Then
            ' A selection change does nothing here while the active window is maximized.
            If (handler.EventType = DbHandlerInfo.DbEventType.SelectionChange) AndAlso (excelApp.ActiveWindow.WindowState = Excel.XlWindowState.xlMaximized) Then
                Return False
            End If
            ' The command text is captured before the merge, so a selection change that leaves it
            ' unchanged skips the reload.
            Dim cmdText As String = listObject.CommandText
            listObject.ObjectCode = handler.HandlerCode
            listObject.MergeCommandValues(values)
            If (handler.EventType = DbHandlerInfo.DbEventType.SelectionChange) AndAlso
                String.Equals(cmdText, listObject.CommandText, StringComparison.Ordinal) Then

                Return False
            End If

            DbDataTable.ReloadQuery(listObject, False, False)
        Else
            ' new range
            Dim range As String = (If(listObject, sd)).ListObject.Range.Cells(1, 1).Address()
            Dim cmd As DbConnectedObjectInfo = handler.HandlerConnectedObject
            ' The new table is inserted only after the optional parameter dialog has been
            ' confirmed.
            If handler.IsConfirmParameters AndAlso Not cmd.EditParameters(False) Then
                Return False
            End If

            DbDataTable.InsertListObject(targetWorksheet, range, cmd)
        End If

        If (skipWindowsActivate) Then
            Return True
        End If

        ' No window handling is needed when the result landed on the sheet that was already
        ' active.
        Dim newSheet As String = targetWorksheet.Name
        If String.Equals(newSheet, previousSheetName, StringComparison.Ordinal) Then
            Return True
        End If

        ' When any window of the workbook already shows the target sheet, the windows are left as
        ' they are.
        Dim oldSheetActive As Boolean = False
        For Each w As Excel.Window In wb.Windows
            If String.Equals(newSheet, ExcelFunctions.GetSheetName(w.ActiveSheet), StringComparison.Ordinal) Then
                oldSheetActive = True
                Exit For
            End If
        Next

        If oldSheetActive Then
            Return True
        End If

        ' With SameWindow the target sheet is activated in the current window. Otherwise a new
        ' window of the requested type shows the target sheet and focus then returns to the
        ' original window. Screen updating is turned off during the switch and restored in
        ' Finally.
        If (handler.TargetWindow = Forms.FormAddWindow.DbWindowType.SameWindow) Then
            targetWorksheet.Activate()
            excelApp.ActiveCell.Select()
        Else
            Dim screenUpdating As Boolean = excelApp.ScreenUpdating
            If screenUpdating Then
                excelApp.ScreenUpdatingLogged("DbHandlers.RunSheetQuery", False)
            End If
            Try
                Dim dvWindow As Excel.Window = excelApp.ActiveWindow
                TableViews.DvApp.AddWindow(excelApp, handler.TargetWindow).Activate()
                targetWorksheet.Activate()
                dvWindow.Activate()
            Finally
                excelApp.ScreenUpdatingLogged("DbHandlers.RunSheetQuery", screenUpdating)
            End Try
        End If

        Return True
    End Function

    ''' <summary>
    ''' Removes the drill-down popup and any added refresh buttons from the list range popup, makes
    ''' the control with Id 459 visible again, and resets the shared menu state. Deleting a control
    ''' shifts the positions of those after it, so the running counter i is lowered after each
    ''' deletion.
    ''' </summary>
    Friend Shared Sub ClearContextMenu(sh As Object)
        Dim ctxMenu As CommandBar = ExcelFunctions.GetSheetApplication(sh).CommandBars("List Range Popup")

        Dim i As Integer = 0
        For Each barControl As CommandBarControl In ctxMenu.Controls
            i += 1
            If (barControl.Tag = "SaveToDB_DrillDown") Then
                ctxMenu.Controls(i + 2).BeginGroup = False
                barControl.Delete()
                i -= 2
                Continue For
            End If
            If (barControl.Id = 459) Then
                If Not barControl.Visible Then barControl.Visible = True
                Continue For
            End If
            If (barControl.Tag = "SaveToDB_Refresh") Then
                barControl.Delete()
                i -= 1
                Continue For
            End If
        Next
        IsContextMenuActive = False
        ContextMenuTarget = Nothing
    End Sub

    ''' <summary>
    ''' Prepares the list range popup for a right-click. Leftovers from earlier clicks are removed.
    ''' For database-bound tables whose Id 459 control is disabled, an enabled copy is added in its
    ''' place. For a single cell in a column with context menu handlers, a drill-down popup with one
    ''' button per handler is added. Cells outside a table go to the pivot table variant.
    ''' </summary>
    Friend Shared Sub RightClick(sh As Object, target As Excel.Range, ByRef cancel As Boolean, handlerClickHandler As Microsoft.Office.Core._CommandBarButtonEvents_ClickEventHandler)
        Dim context As New ListObjectContext(target)
        If (context.ListObject Is Nothing) Then
            RightClickPivotTable(sh, target, cancel, handlerClickHandler)
            Return
        End If
        Dim excelApp As Excel.Application = context.Application
        Dim sd As DbListObject = context.DbListObject

        ' only SaveToDB tables
        Dim isSaveToDbTable As Boolean = sd.IsSaveToDbTable AndAlso sd.NotUseQueryTable

        Dim ctxMenu As CommandBar = excelApp.CommandBars("List Range Popup")

        ' remove old items
        Dim i As Integer = 0
        Dim btnRefresh As CommandBarControl = Nothing
        Dim refreshIndex As Integer = 0

        ' The menu is scanned only when it was changed before or this table may need a replacement
        ' button. IsContextMenuActive is cleared first, and set again below only if items are
        ' added.
        If IsContextMenuActive OrElse isSaveToDbTable Then
            IsContextMenuActive = False
            For Each barControl As CommandBarControl In ctxMenu.Controls
                i += 1
                If (barControl.Tag = "SaveToDB_DrillDown") Then
                    ctxMenu.Controls(i + 2).BeginGroup = False
                    barControl.Delete()
                    i -= 2
                    Continue For
                End If
                If (barControl.Id = 459) Then
                    If Not barControl.Visible Then barControl.Visible = True
                    btnRefresh = barControl
                    refreshIndex = i
                    Continue For
                End If
                If (barControl.Tag = "SaveToDB_Refresh") Then
                    barControl.Delete()
                    i -= 1
                    Continue For
                End If
            Next
        End If

        ' When the Id 459 control is present but disabled, a copy with the same caption is placed
        ' directly after it and routed to the caller's click handler, and the original is hidden.
        ' ClearContextMenu and the next scan undo this through the refresh tag.
        If (Not btnRefresh Is Nothing) AndAlso Not btnRefresh.Enabled Then
            ' enabled menus
            If (isSaveToDbTable) Then
                Dim btnReload As CommandBarButton = CType(ctxMenu.Controls.Add(Microsoft.Office.Core.MsoControlType.msoControlButton, , , refreshIndex + 1, ), CommandBarButton)
                btnReload.Caption = btnRefresh.Caption
                btnReload.Tag = "SaveToDB_Refresh"
                btnReload.FaceId = 459
                btnReload.BeginGroup = True

                AddHandler CType(btnReload, Microsoft.Office.Core._CommandBarButtonEvents_Event).Click, handlerClickHandler
                btnReload = Nothing

                btnRefresh.Visible = False
                IsContextMenuActive = True
            End If
        End If

        ' custom menus
        If Not context.IsOneCell Then
            Return
        End If
        If Not sd.HasHandlersOfContextMenu Then
            Return
        End If

        Dim columnName As String = context.ListObjectCellColumnName

        If String.IsNullOrEmpty(columnName) Then
            Return
        End If

        ' Passing the context drops handlers whose filled command would be unusable, so the menu
        ' lists only items that can run.
        Dim handlers As IList(Of DbHandlerInfo) = GetHandlers(sd, DbHandlerInfo.DbEventType.ContextMenu, columnName, context)
        If handlers.Count = 0 Then
            IsContextMenuActive = False
            ContextMenuTarget = Nothing
            Return
        End If

        ' The target is remembered so that ContextMenuButton_Click can rebuild the same context
        ' when a button is clicked.
        ContextMenuTarget = target

        ' add SaveToDB Drill-down menu
        Dim saveToDBContextMenu As CommandBarPopup = CType(ctxMenu.Controls.Add(Microsoft.Office.Core.MsoControlType.msoControlPopup, , , 1, True), CommandBarPopup)
        saveToDBContextMenu.Caption = LocalizationManager.GetString("SaveToDB Drill-Down")
        saveToDBContextMenu.Tag = "SaveToDB_DrillDown"
        ctxMenu.Controls(2).BeginGroup = True

        ' Captions are built from the same context values that the handlers will receive, so a
        ' caption can show the clicked cell's data.
        Dim values As IDictionary(Of String, Object) = GetEventContextValues(sd, context, columnName, "ContextMenu")

        Dim menuSeparator As Boolean = False
        For Each handler As DbHandlerInfo In handlers

            ' Separator handlers add no button. They only make the next button start a group, so
            ' several separators in a row give one line, and a trailing separator has no effect.
            If (handler.HandlerType.IsMenuSeparator) Then
                menuSeparator = True
                Continue For
            End If

            Dim btnDrilldown As CommandBarButton = CType(saveToDBContextMenu.Controls.Add(Microsoft.Office.Core.MsoControlType.msoControlButton, , , , ), CommandBarButton)
            If menuSeparator Then
                btnDrilldown.BeginGroup = True
                menuSeparator = False
            End If
            ' A literal ampersand is doubled so the caption shows it instead of treating it as an
            ' accelerator key marker.
            btnDrilldown.Caption = ExpandHandlerName(handler.TranslatedHandlerName, values).Replace("&", "&&")
            ' The tag carries the handler's query object name, which ContextMenuButton_Click uses
            ' to look the handler up again. Two handlers with the same name on one column cannot
            ' be told apart: the first one wins.
            btnDrilldown.Tag = handler.HandlerQueryObject
            btnDrilldown.FaceId = handler.FaceID

            AddHandler CType(btnDrilldown, Microsoft.Office.Core._CommandBarButtonEvents_Event).Click, handlerClickHandler

            btnDrilldown = Nothing
        Next
        IsContextMenuActive = True
    End Sub

    ''' <summary>
    ''' The pivot table variant only swaps the disabled Id 459 control for an enabled copy on the
    ''' PivotTable context menu. It adds no drill-down items and clears ContextMenuTarget, so
    ''' buttons from an earlier table menu do nothing. Unlike RightClick, it always scans the menu.
    ''' </summary>
    Friend Shared Sub RightClickPivotTable(sh As Object, target As Excel.Range, ByRef cancel As Boolean, handlerClickHandler As Microsoft.Office.Core._CommandBarButtonEvents_ClickEventHandler)
        Dim pivotTable As Excel.PivotTable = target.GetPivotTable()
        If (pivotTable Is Nothing) Then
            Return
        End If
        Dim sd As DbListObject = DbListObjects.GetDbListObject(pivotTable)
        Dim excelApp As Excel.Application = sd.Application

        ' only SaveToDB tables
        Dim isSaveToDbTable As Boolean = sd.IsSaveToDbTable AndAlso sd.NotUseQueryTable

        Dim ctxMenu As CommandBar = excelApp.CommandBars("PivotTable Context Menu")

        ' remove old items
        Dim i As Integer = 0
        Dim btnRefresh As CommandBarControl = Nothing
        Dim refreshIndex As Integer = 0
        For Each barControl As CommandBarControl In ctxMenu.Controls
            i += 1
            If (barControl.Id = 459) Then
                If Not barControl.Visible Then barControl.Visible = True
                btnRefresh = barControl
                refreshIndex = i
                Continue For
            End If
            If (barControl.Tag = "SaveToDB_Refresh") Then
                barControl.Delete()
                i -= 1
                Continue For
            End If
        Next

        If (Not btnRefresh Is Nothing) AndAlso Not btnRefresh.Enabled Then
            ' enabled menus
            If (isSaveToDbTable) Then
                Dim btnReload As CommandBarButton = CType(ctxMenu.Controls.Add(Microsoft.Office.Core.MsoControlType.msoControlButton, , , refreshIndex + 1, ), CommandBarButton)
                btnReload.Caption = btnRefresh.Caption
                btnReload.Tag = "SaveToDB_Refresh"
                btnReload.FaceId = 459
                btnReload.BeginGroup = True
                AddHandler CType(btnReload, Microsoft.Office.Core._CommandBarButtonEvents_Event).Click, handlerClickHandler
                btnReload = Nothing
                btnRefresh.Visible = False
            End If
        End If
        ContextMenuTarget = Nothing
    End Sub

    ''' <summary>
    ''' Runs the drill-down handler behind a clicked button. The context is rebuilt from the
    ''' remembered cell, the column name is translated, and the handler is found by the contextmenu
    ''' event, the column and the button's tag (column-specific first, then generic). It is run with
    ''' window activation enabled.
    ''' </summary>
    Friend Shared Function ContextMenuButton_Click(ctrl As CommandBarButton, ByRef reloadQuery As Boolean) As Boolean

        If ContextMenuTarget Is Nothing Then Return False

        Dim context As New ListObjectContext(ContextMenuTarget)
        Dim sd As DbListObject = context.DbListObject
        Dim columnName As String = context.ListObjectCellColumnName

        If String.IsNullOrEmpty(columnName) Then Return False

        Dim handlerColumnName As String = Nothing
        If Not sd.HeaderTranslations.TryGetValue(columnName, handlerColumnName) Then
            handlerColumnName = columnName
        End If

        Dim handler As DbHandlerInfo = GetHandler(sd, "contextmenu", handlerColumnName, ctrl.Tag)
        If handler Is Nothing Then Return False

        Return RunQuery(sd, handler, context, columnName, reloadQuery, False)

    End Function

    ''' <summary>
    ''' Returns Nothing unless the context is one cell on sd's sheet inside its table.
    ''' ListObjectCellColumn is 1-based and ColumnNames is 0-based, so the third table column reads
    ''' ColumnNames(2).
    ''' </summary>
    Private Shared Function GetColumnName(sd As DbListObject, context As ListObjectContext) As String

        If Not context.IsOneCell Then Return Nothing

        If context.Worksheet.Name <> sd.Worksheet.Name Then Return Nothing

        If context.Application.Intersect(sd.ListObject.Range, context.Cell) Is Nothing Then Return Nothing

        Return sd.ColumnNames(context.ListObjectCellColumn - 1)
    End Function

    ''' <summary>
    ''' Returns Nothing, not an empty list, for pivot tables or tables without action handlers. When
    ''' the target is not a single table cell, the column is Nothing and only generic handlers with
    ''' an empty ColumnName match.
    ''' </summary>
    Friend Shared Function GetActionHandlers(sd As DbListObject, target As Excel.Range) As IList(Of DbHandlerInfo)
        If Not sd.HasHandlersOfActionsMenu Then Return Nothing
        If sd.IsPivotTable Then Return Nothing

        Dim context As New ListObjectContext(target)
        Dim columnName As String = GetColumnName(sd, context)

        Return GetHandlers(sd, DbHandlerInfo.DbEventType.Actions, columnName)
    End Function

    ''' <summary>
    ''' For a pivot table there is no cell column. If the pivot's connected object is a plain table,
    ''' the handler runs against that table with a context built from its list object. Otherwise it
    ''' runs with a context built from the target's worksheet.
    ''' </summary>
    Friend Shared Function ActionsButton_Click(sd As DbListObject, handler As DbHandlerInfo, target As Excel.Range, ByRef reloadQuery As Boolean) As Boolean

        Dim context As ListObjectContext
        Dim columnName As String
        If Not sd.IsPivotTable Then
            context = New ListObjectContext(target)
            columnName = GetColumnName(sd, context)
        Else
            If Not sd.ConnectedObject.IsPivotTable Then
                sd = sd.ConnectedObject
                context = New ListObjectContext(sd.ListObject)
                columnName = Nothing
            Else
                context = New ListObjectContext(target.Worksheet)
                columnName = Nothing
            End If
        End If

        Return RunQuery(sd, handler, context, columnName, reloadQuery, False)

    End Function

    ''' <summary>
    ''' Runs every matching selection-change handler, not just one, for a cell below the header in a
    ''' named column. Task pane handlers run only when task panes are shown and the user has not
    ''' closed that pane. If any run returns True, the cell is selected again; Excel can throw when
    ''' that is not possible, and that error is ignored.
    ''' </summary>
    Friend Shared Function SelectionChange(context As ListObjectContext, skipWindowsActivate As Boolean) As Boolean
        If Not context.DbListObject.HasHandlersOfSelectionChange Then
            Return False
        End If

        If context.CellRow < context.ListObjectDataRow Then
            Return False
        End If

        Dim columnName As String = context.ListObjectCellColumnName
        If String.IsNullOrEmpty(columnName) Then Return False

        Dim handlers As IList(Of DbHandlerInfo) = GetHandlers(context.DbListObject, DbHandlerInfo.DbEventType.SelectionChange, columnName)
        If handlers.Count = 0 Then Return False

        Dim reloadQuery As Boolean = False
        Dim ret As Boolean = False
        For Each handler In handlers
            If (handler.TargetOutput <> DbHandlerInfo.DbTargetOutput.TaskPane) OrElse
                ((context.DbListObject.ShowTaskPanes) AndAlso Not TaskPaneManager.IsTaskPartClosed(context, handler.HandlerQueryObject)) Then
                ' RunQuery comes before OrElse, so every handler still runs after one has returned
                ' True.
                ret = RunQuery(context.DbListObject, handler, context, columnName, reloadQuery, skipWindowsActivate) OrElse ret
            End If
        Next
        If ret Then
            Try
                context.Cell.Select()
            Catch e As COMException
                ' excel will throw an error
            End Try
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Runs the single resolved double-click handler for a data cell in a named column. Ambiguous
    ''' handlers show GetHandler's warning and nothing runs. cancel is set before running, so the
    ''' caller can suppress Excel's own double-click action even when the handler fails.
    ''' </summary>
    Friend Shared Function DoubleClick(cell As Excel.Range, ByRef cancel As Boolean) As Boolean
        Dim context As New ListObjectContext(cell)
        Dim sd As DbListObject = context.DbListObject
        If Not sd.HasHandlersOfDoubleClick Then
            Return False
        End If
        ' A row number below 1 means the header or a cell outside the table body.
        If context.ListObjectCellRow < 1 Then Return False

        Dim columnName As String = context.ListObjectCellColumnName
        If String.IsNullOrEmpty(columnName) Then Return False

        Dim handler As DbHandlerInfo = GetHandler(sd, DbHandlerInfo.DbEventType.DoubleClick, columnName)
        If (handler Is Nothing) Then Return False

        cancel = True
        Dim reloadQuery As Boolean = False
        Return RunQuery(sd, handler, context, columnName, reloadQuery, False)
    End Function

    ''' <summary>
    ''' Reacts to edited cells or to inserted and deleted rows. It first syncs the undo stack and
    ''' stops if the change undid an add-in command. It then applies, in order: row protection,
    ''' protected columns, formula values, and the change SQL. reloadQuery is cleared whenever a
    ''' step rejects the change.
    ''' </summary>
    Friend Shared Sub CellChanged(sd As DbListObject, target As Excel.Range, isRows As Boolean, ByRef reloadQuery As Boolean)
        Dim hasSheetChangeHandlers As Boolean = sd.HasHandlersOfSheetChange
        Dim hasProtectRows As Boolean = sd.HasHandlersOfProtectRows

        ' Row changes matter only for change handlers and row protection. Protected columns and
        ' formula values apply to cell edits only.
        If isRows AndAlso Not hasSheetChangeHandlers AndAlso Not hasProtectRows Then Return

        Dim hasDoNotChange As Boolean = sd.HasHandlersOfDoNotChange
        Dim hasFormulaValues As Boolean = sd.HasHandlersOfFormulaValues

        If Not hasSheetChangeHandlers AndAlso Not hasDoNotChange AndAlso Not hasFormulaValues AndAlso Not hasProtectRows Then Return

        UndoStack.ReloadCurrentUndoList()

        Dim isUndo As Boolean = UndoStack.IsUndoChange()
        ' An undo that reverts a command of the add-in itself is left alone, so no handler fires
        ' for it.
        If (isUndo AndAlso UndoStack.UndoAddInCommands()) Then
            ' undo the system command
            Return
        End If
        UndoStack.UpdateLastUndoList(False)

        ' Row protection acts only when the undo list has entries.
        If hasProtectRows AndAlso isRows AndAlso Not isUndo Then
            If UndoStack.CurrentUndoList.Count = 0 Then
                ' nothing to do.
            Else
                ProcessProtectRows(sd)
                Return
            End If
        End If

        Dim context As New ListObjectContext(sd.ListObject)
        Dim todo As Excel.Range
        If (isRows) Then
            todo = target
        Else
            ' For cell edits, only the part inside the table's data body is processed.
            todo = context.Application.Intersect(target, context.ListObjectDataBodyRange)
        End If

        ' A rejected edit to a protected column stops processing before any formula value or
        ' change SQL runs.
        If hasDoNotChange AndAlso Not isRows AndAlso Not isUndo AndAlso (UndoStack.CurrentUndoList.Count > 0) AndAlso
            Not ProcessDoNotChange(sd, todo, context) Then

            reloadQuery = False
            Return
        End If

        If hasFormulaValues AndAlso Not isRows AndAlso Not isUndo Then
            ProcessFormulaValues(sd, todo, context)
        End If

        If hasSheetChangeHandlers Then
            If Not ProcessCellChange(sd, todo, context, isRows, reloadQuery) Then
                reloadQuery = False
                Return
            End If

            ' Literal formula values that ProcessFormulaValues put off are written only after the
            ' change SQL succeeded, and only when no reload follows and no handler supplies an
            ' Excel formula.
            If Not isRows AndAlso Not reloadQuery AndAlso Not isUndo AndAlso Not context.HasExcelFormulas Then
                SetFormulaValues(todo, context)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Server informational messages that arrive while change SQL runs are shown to the user one by
    ''' one.
    ''' </summary>
    Private Shared Sub InfoMessageHandler(sender As Object, e As Galtario.Data.DbInfoMessageEventArgs)
        MsgBox(e.Message, MsgBoxStyle.Information)
    End Sub

    ''' <summary>
    ''' Tells the user not to add or delete rows, then runs the command bar control with Id 128
    ''' while Excel events are off, so running it does not fire these handlers again. The previous
    ''' event setting is restored in Finally, and a COM error from the control is ignored.
    ''' </summary>
    Private Shared Function ProcessProtectRows(sd As DbListObject) As Boolean
        If Not sd.HasHandlersOfProtectRows Then Return True
        MsgBox(LocalizationManager.GetString("Do not add or delete rows"), MsgBoxStyle.Information)

        Dim excelApp As Excel.Application = sd.Application
        Dim screenEnable As Boolean = excelApp.EnableEvents
        If screenEnable Then
            excelApp.EnableEvents = False
        End If
        Try
            excelApp.CommandBars.FindControl(Id:=128).Execute()
        Catch e As COMException
        Finally
            If screenEnable Then
                excelApp.EnableEvents = screenEnable
            End If
        End Try
        UndoStack.UpdateLastUndoList(False)
        Return False
    End Function

    ''' <summary>
    ''' Collects the table column positions of all DoNotChange handlers, then checks the edited
    ''' columns. Sheet columns are turned into table positions through the table's first column. For
    ''' example, a table starting in column C has offset 2, so an edit in column E is position 3.
    ''' When nothing protected was touched it returns True; otherwise it names the columns, runs
    ''' control 128 with events off, and returns False.
    ''' </summary>
    Private Shared Function ProcessDoNotChange(sd As DbListObject, changedCells As Excel.Range, context As ListObjectContext) As Boolean
        Dim columnOffset As Integer = context.ListObjectRange.Column - 1
        Dim columnNumbers As New HashSet(Of Integer)
        For Each handler As DbHandlerInfo In sd.Handlers
            Dim column As Integer
            If (handler.EventType = DbHandlerInfo.DbEventType.DoNotChange) AndAlso
                sd.ColumnNumbers.TryGetValue(handler.ColumnName, column) Then

                columnNumbers.Add(column)
            End If
        Next

        Dim message As New List(Of String)
        For Each cell As Excel.Range In changedCells.Columns
            Dim columnIndex As Integer = cell.Column()
            If columnNumbers.Contains(columnIndex - columnOffset) Then
                Dim columnName As String = sd.ListObject.ListColumns(columnIndex - columnOffset).Name
                message.Add(columnName)
            End If
        Next

        If message.Count = 0 Then Return True

        MsgBox(LocalizationManager.GetString("Do not change columns: {0}", String.Join(", ", message)), MsgBoxStyle.Information)

        Dim excelApp As Excel.Application = context.Application
        Dim screenEnable As Boolean = excelApp.EnableEvents
        If screenEnable Then
            excelApp.EnableEvents = False
        End If
        Try
            excelApp.CommandBars.FindControl(Id:=128).Execute()
        Catch e As COMException
        Finally
            If screenEnable Then
                excelApp.EnableEvents = screenEnable
            End If
        End Try
        UndoStack.UpdateLastUndoList(False)
        Return False
    End Function

    ''' <summary>
    ''' Records each FormulaValue handler's value pair by column number; an Item2 of False marks an
    ''' Excel formula. When all values are literal and change handlers exist, writing is put off
    ''' until CellChanged has run the change SQL. Otherwise the values are written now.
    ''' </summary>
    Private Shared Sub ProcessFormulaValues(sd As DbListObject, changedCells As Excel.Range, context As ListObjectContext)

        For Each handler As DbHandlerInfo In sd.Handlers
            Dim column As Integer
            If (handler.EventType = DbHandlerInfo.DbEventType.FormulaValue) AndAlso
                sd.ColumnNumbers.TryGetValue(handler.ColumnName, column) Then

                Dim f As Tuple(Of Object, Boolean) = handler.FormulaValueValue
                context.FormulaValues(column) = f
                If Not f.Item2 Then
                    context.HasExcelFormulas = True
                End If
            End If
        Next

        If Not context.HasExcelFormulas AndAlso sd.HasHandlersOfSheetChange Then Return

        SetFormulaValues(changedCells, context)
    End Sub

    ''' <summary>
    ''' Writes the recorded values into every changed row. If any entry is an Excel formula, every
    ''' entry goes through Formula and is then turned into its value. Otherwise each value is put on
    ''' the clipboard and pasted with the control Id 22 into each cell. Events, screen updating, the
    ''' selection and the clipboard are restored in Finally.
    ''' </summary>
    Private Shared Sub SetFormulaValues(changedCells As Excel.Range, context As ListObjectContext)
        If context.FormulaValues.Count = 0 Then Return

        Dim changedRowIndexes As New List(Of Integer)
        For Each cell As Excel.Range In changedCells.Rows
            changedRowIndexes.Add(cell.Row)
        Next

        Dim hasFormulas As Boolean = context.HasExcelFormulas
        Dim columnOffset As Integer = context.ListObjectRange.Column - 1
        Dim excelApp As Excel.Application = context.Application

        Dim activeCell As Excel.Range = excelApp.ActiveCell
        Dim selection As Excel.Range = excelApp.Selection
        Dim screenUpdating As Boolean = excelApp.ScreenUpdating
        excelApp.ScreenUpdating = False

        Dim screenEnable As Boolean = excelApp.EnableEvents
        If screenEnable Then
            excelApp.EnableEvents = False
        End If

        Dim cmdPasteValues As CommandBarControl = excelApp.CommandBars.FindControl(Id:=22)

        Try
            Dim sheet As Excel.Worksheet = context.Worksheet
            For Each pair As KeyValuePair(Of Integer, Tuple(Of Object, Boolean)) In context.FormulaValues
                If Not hasFormulas Then
                    ' Each column's text is placed on the clipboard once, before that column's
                    ' rows are pasted.
                    My.Computer.Clipboard.SetText(CStr(pair.Value.Item1), TextDataFormat.UnicodeText)
                End If

                For Each row As Integer In changedRowIndexes
                    Dim cell As Excel.Range = sheet.Cells(row, columnOffset + pair.Key)
                    If hasFormulas Then
                        cell.Formula = pair.Value.Item1
                        ' Assigning the value back over the formula leaves the computed result in
                        ' the cell instead of the formula.
                        cell.Value = cell.Value
                    Else
                        excelApp.Goto(cell)
                        Try
                            cmdPasteValues.Execute()
                        Catch e As COMException
                        End Try
                    End If
                Next
            Next
            ' The undo list is updated only when every write succeeded; a COM error skips this
            ' step.
            UndoStack.UpdateLastUndoList(True)
        Catch e As COMException
        Finally
            If Not hasFormulas Then
                excelApp.Goto(activeCell)
                selection.Select()
            End If
            If screenEnable Then
                excelApp.EnableEvents = screenEnable
            End If
            If screenUpdating Then
                excelApp.ScreenUpdating = screenUpdating
            End If
            If Not hasFormulas Then
                My.Computer.Clipboard.Clear()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Builds the change SQL, either one statement for a row change or one per handled cell, and
    ''' runs it with server messages shown. An empty SQL string counts as success. On failure the
    ''' error is shown, control 128 runs with events off, the undo list is synced, and False makes
    ''' CellChanged clear reloadQuery. reloadQuery is set only when a Reload handler was used.
    ''' </summary>
    Private Shared Function ProcessCellChange(sd As DbListObject, changedCells As Excel.Range, context As ListObjectContext, isRows As Boolean, ByRef reloadQuery As Boolean) As Boolean
        Dim builders As New Dictionary(Of Integer, IDbQueryBuilderProcedure)()
        Dim hasReloadQuery As Boolean = False

        Dim sql As String
        If (isRows) Then
            sql = GenerateRowChangedSQL(sd, changedCells, context, hasReloadQuery)
        Else
            Dim todoCells As Excel.Range = Nothing
            PrepareChangedCells(sd, changedCells, builders, todoCells, hasReloadQuery)
            sql = GenerateChangedSQL(sd, todoCells, context, builders)
        End If
        If String.IsNullOrEmpty(sql) Then Return True

        If Not DbCache.ExecuteNonQuery(sd.Worksheet, sd.Connection, sql, AddressOf InfoMessageHandler) Then
            DbLoader.ShowLastMessage()
            Dim excelApp As Excel.Application = context.Application
            Dim screenEnable As Boolean = excelApp.EnableEvents
            If screenEnable Then
                excelApp.EnableEvents = False
            End If
            Try
                excelApp.CommandBars.FindControl(Id:=128).Execute()
            Catch e As COMException
            Finally
                If screenEnable Then
                    excelApp.EnableEvents = screenEnable
                End If
            End Try
            UndoStack.UpdateLastUndoList(False)
            Return False
        End If

        If (hasReloadQuery) Then reloadQuery = True
        Return True
    End Function

    ''' <summary>
    ''' Row changes use only the generic Change handler, with no column. The count and index are
    ''' both 1, and the cell address is the whole changed range, for example A5:F7. With no column,
    ''' GetEventContextValues adds no cell or row values.
    ''' </summary>
    Private Shared Function GenerateRowChangedSQL(sd As DbListObject, changedCells As Excel.Range, context As ListObjectContext, ByRef hasReloadQuery As Boolean) As String
        Dim handler As DbHandlerInfo = GetHandler(sd, DbHandlerInfo.DbEventType.Change, Nothing)
        If (handler Is Nothing) Then Return Nothing

        Dim builder As IDbQueryBuilderProcedure = GetQueryBuilder(sd, handler)
        If (builder Is Nothing) Then Return Nothing

        If (handler.TargetOutput = DbHandlerInfo.DbTargetOutput.Reload) Then hasReloadQuery = True

        Dim baseValues As IDictionary(Of String, Object) = GetEventContextBaseValues(sd, context, "Change")

        baseValues("changedcellcount") = 1
        baseValues("changed_cell_count") = 1

        Dim values As IDictionary(Of String, Object) = GetEventContextValues(sd, context, Nothing, baseValues)
        values("changedcellindex") = 1
        values("changed_cell_index") = 1
        values("celladdress") = changedCells.Address(False, False)
        values("cell_address") = values("celladdress")

        Return builder.Query(values)
    End Function

    Private Shared Function GenerateChangedSQL(sd As DbListObject, todoCells As Excel.Range, context As ListObjectContext, builders As Dictionary(Of Integer, IDbQueryBuilderProcedure)) As String
        If todoCells Is Nothing Then Return Nothing

        Dim baseValues As IDictionary(Of String, Object) = GetEventContextBaseValues(sd, context, "Change")

        Dim changedCellCound As Integer = todoCells.Count
        baseValues("changedcellcount") = changedCellCound
        baseValues("changed_cell_count") = changedCellCound

        Dim sb As New StringBuilder()
        Dim columnOffset As Integer = sd.ListObject.Range.Column - 1
        Dim lastColumnIndex As Integer = -1
        Dim r As String = Nothing
        Dim builder As IDbQueryBuilderProcedure = Nothing
        Dim changedCellIndex As Integer = 0
        For Each c As Excel.Range In todoCells.Cells
            changedCellIndex += 1
            Dim columnIndex As Integer = c.Column()
            If (lastColumnIndex <> columnIndex) Then
                lastColumnIndex = columnIndex
                If Not builders.TryGetValue(columnIndex, builder) OrElse (builder Is Nothing) Then
                    Continue For
                End If
                r = sd.ListObject.ListColumns(columnIndex - columnOffset).Name
            End If

            ' The shared context is pointed at each cell in turn, so the value, address and row
            ' parameters describe that cell.
            context.Cell = c

            Dim values As IDictionary(Of String, Object) = GetEventContextValues(sd, context, r, baseValues)
            values("changedcellindex") = changedCellIndex
            values("changed_cell_index") = changedCellIndex
            Dim query As String = builder.Query(values)
            If Not String.IsNullOrEmpty(query) Then
                sb.Append(query)
            End If

        Next

        If sb.Length = 0 Then
            Return Nothing
        End If

        Return sb.ToString()
    End Function

    Private Shared Sub PrepareChangedCells(sd As DbListObject, changedCells As Excel.Range, builders As Dictionary(Of Integer, IDbQueryBuilderProcedure), ByRef todoCells As Excel.Range, ByRef hasReloadQuery As Boolean)
        Dim excelApp As Excel.Application = sd.Application
        Dim columnOffset As Integer = sd.ListObject.Range.Column - 1
        Dim builder As IDbQueryBuilderProcedure = Nothing
        For Each cell As Excel.Range In changedCells.Cells
            Dim columnIndex As Integer = cell.Column
            If Not builders.TryGetValue(columnIndex, builder) Then
                builder = Nothing
                Dim listColumn As Excel.ListColumn = sd.ListObject.ListColumns(columnIndex - columnOffset)
                Dim columnName As String = listColumn.Name

                If Not SkipByFormula(sd, cell, listColumn, columnName) Then
                    Dim handler As DbHandlerInfo = GetHandler(sd, DbHandlerInfo.DbEventType.Change, columnName)
                    If (Not handler Is Nothing) Then
                        builder = GetQueryBuilder(sd, handler)
                        If (Not builder Is Nothing) AndAlso (handler.TargetOutput = DbHandlerInfo.DbTargetOutput.Reload) Then hasReloadQuery = True
                    End If
                End If
                builders(columnIndex) = builder
            End If
            If (Not builder Is Nothing) Then
                If (todoCells Is Nothing) Then
                    todoCells = cell
                Else
                    todoCells = excelApp.Union(todoCells, cell)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns True when the cell holds the same R1C1 formula as the first and last cells of its
    ''' column. In that case the edit is treated as a calculated column fill and sends no change
    ''' SQL. R1C1 makes relative formulas such as =RC[-1]*2 compare equal across rows. Columns
    ''' listed in FormulaColumns are never skipped.
    ''' </summary>
    Private Shared Function SkipByFormula(sd As DbListObject, cell As Excel.Range, listColumn As Excel.ListColumn, columnName As String) As Boolean

        If sd.FormulaColumns.Contains(columnName) Then Return False

        Dim value As Object = cell.FormulaR1C1
        If Not ExcelFunctions.IsFormula(value) Then Return False

        Dim data As Excel.Range = listColumn.DataBodyRange
        Dim firstValue As Object = data.Cells(1, 1).FormulaR1C1
        Dim lastValue As Object = data.Cells(data.Count, 1).FormulaR1C1

        If ExcelFunctions.IsFormula(firstValue) AndAlso
           ExcelFunctions.IsFormula(lastValue) AndAlso
           String.Equals(CStr(value), CStr(firstValue), StringComparison.Ordinal) AndAlso
           String.Equals(CStr(value), CStr(lastValue), StringComparison.Ordinal) Then

            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Handlers whose command is database code get a builder over the handler's code. All others
    ''' get a procedure builder with the provider's execute format for the handler type, the object
    ''' name and the command's parameters.
    ''' </summary>
    Private Shared Function GetQueryBuilder(sd As DbListObject, handler As DbHandlerInfo) As IDbQueryBuilderProcedure
        Dim cmd As DbConnectedObjectInfo = handler.HandlerConnectedObject
        If (cmd.ObjectType.IsDbCode) Then
            Return New DbQueryBuilderSqlCode(sd.Connection.Provider.Server, handler.HandlerCode)
        End If
        Return New DbQueryBuilderProcedure(sd.Connection.Provider.Server,
                                           sd.Connection.Provider.ExecuteFormat(handler.HandlerType.TypeName),
                                           handler.HandlerQueryObject,
                                           handler.HandlerType.TypeName,
                                           cmd.Parameters)
    End Function

End Class
End Namespace
