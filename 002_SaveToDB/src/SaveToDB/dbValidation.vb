' Builds and maintains Excel list validation for a database-backed table, using helper tables on a
' dedicated lists worksheet as the list sources. CreateValidationLists finds or inserts one helper
' table per validation or selection-list handler and reloads it with the parent table's command
' values. It then gives duplicate display names distinct labels, and either writes an
' INDIRECT-based list validation on the column or stores the formula for selection lists. The
' column-to-helper-table map in ValidationListObjects is shared state: ReloadValidationLists
' rebuilds it from existing cell validations, and the translation helpers read it to swap codes
' and display names. The localized INDIRECT name is discovered once and cached in a shared field.
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Tools.Excel
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports Galtario.Core
Imports Galtario.Core.Services
Imports Galtario.Data
Imports Galtario.Office
Imports Galtario.Office.Excel
Imports SaveToDB.OfficeUtilities

Namespace SaveToDB
''' <summary>
''' Holds only Shared members, so all state lives in the DbListObject passed in, apart from the
''' cached function name.
''' </summary>
Friend NotInheritable Class dbValidation

    ''' <summary>
    ''' Return name of function to decode indirect text
    ''' INDIRECT or INDIRETTO
    ''' </summary>
    Private Shared IndirectFunction As String

    ''' <summary>
    ''' Private constructor, so the class cannot be instantiated.
    ''' </summary>
    Private Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Found and set the objects to get validation listst from.
    ''' </summary>
    ''' <param name="sd">DbListObject to parse</param>
    ''' <param name="reloadObjectInformation">Parse dropdown lists even if context objects are not changed, because object name was changed</param>
    ''' <param name="commandTextChanged">Objects are changed</param>
    ''' <returns>True if the caller should update validation list values</returns>
    Friend Shared Function CreateValidationLists(sd As DbListObject,
                                                 reloadObjectInformation As Boolean,
                                                 commandTextChanged As Boolean,
                                                 lastValidationListObjects As IDictionary(Of String, String)) As Boolean

        ' Without a reload request, work is needed only when the table has context-dependent lists
        ' and its command text changed. For example, reload=False, HasContextValidation=True and
        ' commandTextChanged=True passes through, while any False among the last two returns
        ' False.
        If reloadObjectInformation = False _
            AndAlso (sd.HasContextValidation = False OrElse commandTextChanged = False) Then
            Return False
        End If
        ' Rebuilds the column-to-table map from the cells' current validations on a reload, or
        ' when context lists are flagged but the map is empty.
        If reloadObjectInformation _
           OrElse (sd.ValidationListObjects.Count = 0 AndAlso sd.HasContextValidation) Then
            ReloadValidationLists(sd)
        End If
        ' Reset here and set True again below whenever a list in use has parameters, so after the
        ' call it reflects only the current lists.
        sd.HasContextValidation = False
        If (sd.ValidationListObjects.Count = 0 _
        AndAlso sd.HasHandlersOfValidationOrSelectionLists = False) Then
            Return False
        End If
        ' Collects helper table names already refreshed or created in this call, so a table shared
        ' by several columns is queried once and the second loop skips it; names compare
        ' case-insensitively.
        Dim objectsDone As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim validationListObject As DbListObject = Nothing
        Dim listObjectName As String = Nothing
        Dim commandText As String = Nothing
        ' The handler pass runs only on a reload; otherwise only the second loop below refreshes
        ' parameterized tables.
        If sd.HasHandlersOfValidationOrSelectionLists Then
            If reloadObjectInformation Then
                ' The lists sheet must exist before it is fetched by name on the next lines.
                If AddInGlobal.WorksheetExists(sd.Workbook, "SaveToDB_Lists") = False Then
                    DbSheets.Insert(sd.Workbook)
                End If
                Dim wsValues As Excel.Worksheet = Nothing
                wsValues = sd.Workbook.Worksheets("SaveToDB_Lists")
                ' Maps a base list name to the actual name chosen for a parameterized list during
                ' this call, so later columns with the same handler reuse that table instead of
                ' creating another.
                Dim lastestValidationListNames As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                For Each info As DbHandlerInfo In GetValidationAndSelectionListHandlers(sd)
                    ' When the column is already mapped to a live table bound to the same
                    ' connected object (same schema, name and type code), that table is reloaded
                    ' in place and the column's validation is left as it is.
                    If sd.ValidationListObjects.TryGetValue(info.ColumnName, listObjectName) Then
                        validationListObject = DbListObjects.GetDbListObjectByName(sd.Workbook, listObjectName)
                        If validationListObject IsNot Nothing AndAlso
                           DbObjectInfo.EqualSchemaNameTypeCode(validationListObject, info.HandlerConnectedObject) Then
                            If objectsDone.Contains(validationListObject.Name) Then
                                Continue For
                            Else
                                objectsDone.Add(validationListObject.Name)
                                If validationListObject.Parameters.Count > 0 Then
                                    sd.HasContextValidation = True
                                End If
                                validationListObject.SetCommandValues(sd.CommandValues)
                                validationListObject.IsValidationListObject = True
                                DbDataTable.ReloadQuery(validationListObject, False, False, commandText)
                                validationListObject = DbListObjects.GetDbListObjectByName(sd.Workbook, listObjectName)
                                MakeValidationUniqueNames(validationListObject)
                            End If
                            ' Skips the creation and formula steps below, so the existing
                            ' validation on this column stays untouched.
                            Continue For
                        End If
                    End If
                    ' Base name from schema and handler with spaces and dots removed, e.g. schema
                    ' "s 1" and handler "h.x" give "vl_s1_hx".
                    listObjectName = "vl_" & info.HandlerSchema & "_" & info.HandlerName
                    listObjectName = listObjectName.Replace(" ", "").Replace(".", "")
                    ' Parameterized handlers produce context-dependent lists, so the name is taken
                    ' from the previous mapping when it still starts with the base name, then from
                    ' this call's picks, and otherwise a free name is requested. Parameterless
                    ' handlers share one table named exactly by the base name.
                    If info.HandlerConnectedObject.Parameters.Count > 0 Then
                        sd.HasContextValidation = True
                        Dim listObjectNameKey As String = listObjectName
                        ' Example: a previous mapping of the column to "vl_s_h2" starts with
                        ' "vl_s_h", so "vl_s_h2" is reused.
                        If lastValidationListObjects IsNot Nothing _
                           AndAlso lastValidationListObjects.TryGetValue(info.ColumnName, listObjectName) _
                           AndAlso listObjectName.StartsWith(listObjectNameKey, StringComparison.Ordinal) Then
                            lastestValidationListNames(listObjectNameKey) = listObjectName
                            validationListObject = DbListObjects.GetDbListObjectByName(sd.Workbook, listObjectName)
                        Else
                            If lastestValidationListNames.TryGetValue(listObjectNameKey, listObjectName) Then
                                validationListObject = DbListObjects.GetDbListObjectByName(sd.Workbook, listObjectName)
                            Else
                                validationListObject = Nothing
                                ' Leaving the object Nothing forces the creation branch below
                                ' under the free name just obtained.
                                listObjectName = DbListObjects.GetFreeListObjectName(sd.Workbook, listObjectNameKey)
                                lastestValidationListNames(listObjectNameKey) = listObjectName
                            End If
                        End If
                    Else
                        validationListObject = DbListObjects.GetDbListObjectByName(sd.Workbook, listObjectName)
                    End If
                    If validationListObject Is Nothing OrElse Not validationListObject.IsAlive Then
                        Dim listObjectCell As Excel.Range
                        With wsValues.UsedRange
                            ' Row after the used range plus one blank row: a used range starting
                            ' at row 1 with 10 rows gives row 12, leaving row 11 empty.
                            listObjectCell = wsValues.Cells(.Row + .Rows.Count + 1, 1)
                        End With
                        ' If the row above still belongs to a table, moves one row further down so
                        ' the new table does not touch it.
                        If listObjectCell.Offset(-1, 0).ListObject IsNot Nothing Then
                            listObjectCell = listObjectCell.Offset(1, 0)
                        End If
                        ' Marked done so the second loop does not reload a table that was just
                        ' queried.
                        objectsDone.Add(listObjectName)
                        ' Parameterized connected objects receive the parent's command values
                        ' before insertion so the list query is filtered by the current context.
                        If info.HandlerConnectedObject.Parameters.Count > 0 Then
                            info.HandlerConnectedObject.SetCommandValues(sd.CommandValues)
                        End If
                        DbDataTable.InsertValidationListObject(wsValues, listObjectCell.Address, info.HandlerConnectedObject, listObjectName, commandText)
                        validationListObject = DbListObjects.GetDbListObjectByName(sd.Workbook, listObjectName)
                        If validationListObject IsNot Nothing Then
                            ' May cut and reinsert the new table to keep the helper tables ordered
                            ' by column count.
                            ReorderListObjects(validationListObject)
                        End If
                    End If
                    ' Insertion produced no table; this column gets no validation or formula.
                    If validationListObject Is Nothing Then
                        Continue For
                    End If
                    Dim validationColumn As Excel.ListColumn = GetValidationColumn(validationListObject, info.ColumnName)
                    Dim formula As String = dbValidation.GetValidationFormula(validationListObject.Workbook, validationListObject.Name, validationColumn.Name)
                    ' Records the mapping so later calls, reloads and the translation helpers find
                    ' this column's helper table.
                    sd.ValidationListObjects(info.ColumnName) = validationListObject.Name
                    ' Only validation-list handlers get cell validation; selection lists keep just
                    ' the formula in SelectionListFormulas.
                    If info.EventType = DbHandlerInfo.DbEventType.ValidationList Then
                        CreateColumnValidation(sd, info.ColumnName, validationColumn, formula)
                    Else
                        sd.SelectionListFormulas(info.ColumnName) = formula
                    End If
                Next
            End If
        End If
        ' Second pass over all mapped tables not yet handled: on a reload every one is refreshed,
        ' otherwise only tables with parameters, because only their contents depend on the command
        ' values.
        For Each listObjectName In sd.ValidationListObjects.Values
            If objectsDone.Contains(listObjectName) Then
                Continue For
            End If
            validationListObject = DbListObjects.GetDbListObjectByName(sd.Workbook, listObjectName)
            If validationListObject Is Nothing Then
                Continue For
            End If
            If reloadObjectInformation OrElse
             validationListObject.Parameters.Count <> 0 Then
                objectsDone.Add(listObjectName)
                If validationListObject.Parameters.Count > 0 Then
                    sd.HasContextValidation = True
                End If
                validationListObject.SetCommandValues(sd.CommandValues)
                validationListObject.IsValidationListObject = True
                DbDataTable.ReloadQuery(validationListObject, False, False, commandText)
                validationListObject = DbListObjects.GetDbListObjectByName(sd.Workbook, listObjectName)
                MakeValidationUniqueNames(validationListObject)
            End If
        Next
        ' True tells the caller that validation list values should be updated.
        Return True
    End Function

    ''' <summary>
    ''' Replaces codes stored in validation columns with the display names from their helper tables,
    ''' writing each changed column back in one assignment.
    ''' </summary>
    Friend Shared Sub ReplaceIdWithNames(sd As DbListObject)
        If sd.HasHandlersOfValidationLists = False _
                OrElse sd.ListObject.DataBodyRange Is Nothing Then
            Exit Sub
        End If
        ' Keyed by helper table name; each inner dictionary maps code text to display name. The
        ' local names below read it the other way round.
        Dim idToValue As IDictionary(Of String, IDictionary(Of String, Object)) = dbValidation.LoadIdToValueTranslation(sd)
        Dim app As Excel.Application = sd.Application
        Dim enableEvents As Boolean = app.EnableEvents
        Dim displayAlerts As Boolean = app.DisplayAlerts
        ' Set once a column has been written; the Finally block restores events and alerts only in
        ' that case.
        Dim screenUpdating = False
        Dim screenUpdatingDone As Boolean = False
        ' Holds the 1-based column index of a temporary AutoFilter applied below, or 0 when none
        ' was applied.
        Dim HasHiddenRows As Integer = 0
        Try
            For Each listColumnName As KeyValuePair(Of String, String) In sd.ValidationListObjects
                Dim valueToId As IDictionary(Of String, Object) = Nothing
                If idToValue.TryGetValue(listColumnName.Value, valueToId) Then
                    If valueToId Is Nothing OrElse valueToId.Count = 0 Then
                        Continue For
                    End If
                    Dim listColumn As Excel.ListColumn
                    ' A mapped column that no longer exists raises a COM error and is skipped.
                    Try
                        listColumn = sd.ListObject.ListColumns(listColumnName.Key)
                    Catch ex As COMException
                        Continue For
                    End Try
                    Dim values(,) As Object = listColumn.DataBodyRange.GetRangeValueArray()
                    ' The column range is one cell wide, so the upper bound of the second
                    ' dimension is that single column.
                    Dim col As Integer = values.GetUpperBound(1)
                    Dim newValue As Object = Nothing
                    Dim changed As Boolean = False
                    For n = values.GetLowerBound(0) To values.GetUpperBound(0)
                        If values(n, col) Is Nothing Then Continue For
                        ' String names are prefixed with an apostrophe so Excel stores them as
                        ' text instead of converting values such as "001" to numbers.
                        If valueToId.TryGetValue(values(n, col).ToString(), newValue) Then
                            If newValue IsNot Nothing AndAlso
                               TypeOf newValue Is String Then
                                values(n, col) = "'" & CStr(newValue)
                            Else
                                values(n, col) = newValue
                            End If
                            changed = True
                        Else
                            ' Excel returns date cells as Date, so a second lookup uses the OLE
                            ' serial in invariant "G" format, e.g. serial 45000 looks up key
                            ' "45000" and a half day looks up "45000.5".
                            If TypeOf values(n, col) Is Date Then
                                If valueToId.TryGetValue(CDate(values(n, col)).ToOADate().ToString("G", CultureInfo.InvariantCulture), newValue) Then
                                    If newValue IsNot Nothing AndAlso
                                       TypeOf newValue Is String Then
                                        values(n, col) = "'" & CStr(newValue)
                                    Else
                                        values(n, col) = newValue
                                    End If
                                    changed = True
                                End If
                            End If
                        End If
                    Next
                    If changed Then
                        ' On the first changed column, visible cells are probed once with events
                        ' and alerts off; SpecialCells raises a COM error when nothing is visible.
                        If screenUpdatingDone = False Then
                            screenUpdatingDone = True
                            app.DisplayAlerts = False
                            app.EnableEvents = False
                            Dim visibleCells As Excel.Range = Nothing
                            Try
                                visibleCells = listColumn.DataBodyRange.SpecialCells(Excel.XlCellType.xlCellTypeVisible)
                            Catch ex As COMException
                                ' No visible cells, no specialcells method
                            End Try
                            app.DisplayAlerts = True
                            app.EnableEvents = enableEvents
                            ' Fewer visible rows than data rows means rows are hidden; the first
                            ' column without an active filter then gets a filter with criterion "
                            ' ", and its index is kept so the filter is removed after the loop.
                            If visibleCells Is Nothing _
                                    OrElse visibleCells.Rows.Count < values.GetLength(0) Then
                                Dim autoFilter As Excel.AutoFilter = sd.ListObject.AutoFilter
                                If autoFilter IsNot Nothing Then
                                    For n = 1 To sd.ListObject.ListColumns.Count
                                        If autoFilter.Filters(n).On = False Then
                                            HasHiddenRows = n
                                            sd.Range.AutoFilter(n, " ", Excel.XlAutoFilterOperator.xlAnd)
                                            Exit For
                                        End If
                                    Next
                                End If
                            End If
                        End If
                        ' Events stay off while the array is written back and are restored in
                        ' Finally.
                        screenUpdating = True
                        app.EnableEvents = False
                        listColumn.DataBodyRange.Value = values
                    End If
                End If
            Next
            ' Clears the temporary filter on the column recorded above.
            If HasHiddenRows > 0 Then
                sd.Range.AutoFilter(HasHiddenRows)
            End If
        Finally
            ' Events are restored only if they were on at the start.
            If screenUpdating AndAlso
                enableEvents Then
                app.EnableEvents = enableEvents
            End If
            If screenUpdating Then
                app.DisplayAlerts = displayAlerts
            End If
        End Try
    End Sub

    ''' <summary>
    ''' For each helper table used by a validation-list column, reads its code and name rows into a
    ''' case-insensitive code-to-name dictionary.
    ''' </summary>
    Private Shared Function LoadIdToValueTranslation(sd As DbListObject) As IDictionary(Of String, IDictionary(Of String, Object))
        Dim idToValue = New Dictionary(Of String, IDictionary(Of String, Object))
        For Each listColumnValidation In sd.ValidationListObjects
            ' Selection-list columns are skipped; their values are not translated.
            If sd.SelectionListFormulas.ContainsKey(listColumnValidation.Key) Then
                Continue For
            End If
            Dim listName As String = listColumnValidation.Value
            Dim validationList As IDictionary(Of String, Object) = Nothing
            ' A table used by several columns is read once.
            If idToValue.TryGetValue(listName, validationList) Then
                'If already loaded, it is a loop at SD level - exit
                Continue For
            Else
                ' A Nothing placeholder is stored first, so a table that fails the checks below is
                ' not tried again for another column.
                idToValue(listColumnValidation.Value) = Nothing
            End If
            Dim validationListObject As DbListObject = DbListObjects.GetDbListObjectByName(sd.Workbook, listName)
            If validationListObject Is Nothing Then
                Continue For
            End If
            Dim hasRowNumbers As Boolean = validationListObject.ListObject.HasRowNumbers()
            ' Only tables with exactly a code and a name column, plus an optional leading
            ' row-number column, are used.
            If validationListObject.ListObject.ListColumns.Count <> If(hasRowNumbers, 3, 2) Then
                Continue For
            End If
            Dim range As Excel.Range = validationListObject.Range
            If hasRowNumbers Then
                ' Drops the row-number column, leaving code then name.
                range = CType(range.Columns("B:C"), Excel.Range)
            End If
            ' The whole table range includes the header row, which the loop skips by starting one
            ' past the lower bound.
            Dim values(,) As Object = range.Value
            validationList = New Dictionary(Of String, Object)(StringComparer.CurrentCultureIgnoreCase)
            Dim codeCol As Integer = values.GetLowerBound(1)
            Dim nameCol As Integer = codeCol + 1
            For r = values.GetLowerBound(0) + 1 To values.GetUpperBound(0)
                If values(r, codeCol) Is Nothing OrElse
                   values(r, nameCol) Is Nothing Then
                    Continue For
                End If
                Dim name As String = values(r, nameCol).ToString()
                Dim key As String = values(r, codeCol).ToString()
                ' A later duplicate code overwrites the name of an earlier one.
                validationList.Item(key) = name
            Next
            idToValue(listColumnValidation.Value) = validationList
        Next
        Return idToValue
    End Function

    ''' <summary>
    ''' Gives duplicate display names in a helper table distinct labels by appending their codes,
    ''' and writes the data body back only when something changed.
    ''' </summary>
    Friend Shared Sub MakeValidationUniqueNames(sd As DbListObject)
        Dim lo As Excel.ListObject = sd.ListObject
        Dim rng As Excel.Range = lo.DataBodyRange
        If rng Is Nothing Then
            Exit Sub
        End If
        Dim hasRowNumbers As Boolean = lo.HasRowNumbers()
        ' Expects code and name columns, plus an optional row-number column that is dropped next.
        If rng.Columns.Count <> If(hasRowNumbers, 3, 2) Then
            Exit Sub
        End If
        If hasRowNumbers Then
            rng = CType(rng.Columns("B:C"), Excel.Range)
        End If
        Dim values(,) As Object = rng.Value
        ' The data body has no header row, so hasHeaders is False; a False result means nothing
        ' changed and nothing is written.
        If MakeUniqueNames(values, False) = False Then
            Exit Sub
        End If
        Dim app As Excel.Application = sd.Application
        Dim enableEvents As Boolean = app.EnableEvents
        ' Events are off during the write and restored only if they were on before.
        app.EnableEvents = False
        Try
            rng.Value = values
        Finally
            If enableEvents Then
                app.EnableEvents = enableEvents
            End If
        End Try
    End Sub

    ''' <summary>
    ''' counts maps a display name to the row of its first occurrence, or -1 once that first row has
    ''' been suffixed. Rows (1,"A"), (2,"A") and (3,"A") become "A [1]", "A [2]" and "A [3]".
    ''' Returns True when a first occurrence was suffixed; arrays not exactly two columns wide are
    ''' left alone.
    ''' </summary>
    Friend Shared Function MakeUniqueNames(values(,) As Object, hasHeaders As Boolean) As Boolean
        If values.GetLength(1) <> 2 Then
            Return False
        End If
        Dim keyCol As Integer = values.GetLowerBound(1)
        Dim valueCol As Integer = keyCol + 1
        ' Case-insensitive, so "a" and "A" count as duplicates.
        Dim counts As New Dictionary(Of String, Integer)(StringComparer.CurrentCultureIgnoreCase)
        Dim ret As Boolean = False
        Dim countIndex As Integer
        ' With headers, the first row is skipped.
        For r = values.GetLowerBound(0) + If(hasHeaders, 1, 0) To values.GetUpperBound(0)
            If values(r, keyCol) Is Nothing OrElse
               values(r, valueCol) Is Nothing Then
                Continue For
            End If
            Dim key As String = values(r, valueCol).ToString()
            If counts.TryGetValue(key, countIndex) = False Then
                counts(key) = r
            Else
                ' The first occurrence was already suffixed, so only this row gets its code
                ' appended.
                If countIndex = -1 Then
                    values(r, valueCol) = key & " [" & values(r, keyCol).ToString() & "]"
                Else
                    values(r, valueCol) = key & " [" & values(r, keyCol).ToString() & "]"
                    values(countIndex, valueCol) = values(countIndex, valueCol).ToString() & " [" & values(countIndex, keyCol).ToString() & "]"
                    counts(key) = -1
                    ret = True
                End If
            End If
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Same rule for a list of pairs whose Key is the display name and Value the code: [("A",1),
    ''' ("A",2)] becomes [("A [1]",1), ("A [2]",2)]. Indices start at 0, so -1 marks a first
    ''' occurrence already suffixed.
    ''' </summary>
    Friend Shared Sub MakeUniqueValueNames(values As IList(Of KeyValuePair(Of String, Object)))
        Dim counts As New Dictionary(Of String, Integer)(StringComparer.CurrentCultureIgnoreCase)
        Dim countIndex As Integer
        For r = 0 To values.Count - 1
            Dim value As KeyValuePair(Of String, Object) = values(r)
            If value.Key Is Nothing OrElse
               value.Value Is Nothing Then
                Continue For
            End If
            If counts.TryGetValue(value.Key, countIndex) = False Then
                counts(value.Key) = r
            Else
                values(r) = New KeyValuePair(Of String, Object)(value.Key &
                    " [" & value.Value.ToString() & "]", value.Value)
                If countIndex >= 0 Then
                    values(countIndex) = New KeyValuePair(Of String, Object)(values(countIndex).Key &
                        " [" & values(countIndex).Value.ToString() & "]", values(countIndex).Value)
                    counts(value.Key) = -1
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds, per table column number, a case-insensitive map from display name to code, used to
    ''' turn names chosen in dropdowns back into ids.
    ''' </summary>
    Friend Shared Function LoadValueToIdTranslation(sd As DbListObject) As IDictionary(Of Int32, IDictionary(Of String, Object))
        Dim valueToId As New Dictionary(Of Int32, IDictionary(Of String, Object))
        For Each listColumnValidation In sd.ValidationListObjects
            If sd.SelectionListFormulas.ContainsKey(listColumnValidation.Key) Then
                Continue For
            End If
            Dim col As Integer
            ' Columns missing from ColumnNumbers are skipped, because the result is keyed by
            ' column number.
            If Not sd.ColumnNumbers.TryGetValue(listColumnValidation.Key, col) Then
                Continue For
            End If
            Dim listName As String = listColumnValidation.Value
            Dim validationListObject As DbListObject = DbListObjects.GetDbListObjectByName(sd.Workbook, listName)
            If validationListObject Is Nothing Then
                Continue For
            End If
            Dim hasRowNumbers As Boolean = validationListObject.ListObject.HasRowNumbers()
            If validationListObject.ListObject.ListColumns.Count <> If(hasRowNumbers, 3, 2) Then
                Continue For
            End If
            Dim range As Excel.Range = validationListObject.Range
            If hasRowNumbers Then
                range = CType(range.Columns("B:C"), Excel.Range)
            End If
            Dim values(,) As Object = range.Value
            Dim validationList As New Dictionary(Of String, Object)(StringComparer.CurrentCultureIgnoreCase)
            Dim codeCol As Integer = values.GetLowerBound(0)
            Dim nameCol As Integer = codeCol + 1
            For r = values.GetLowerBound(0) + 1 To values.GetUpperBound(0)
                If values(r, codeCol) Is Nothing OrElse
                   values(r, nameCol) Is Nothing Then
                    Continue For
                End If
                Dim name As String = values(r, nameCol).ToString()
                Dim id As Object = values(r, codeCol)
                ' Registers the full label and, for a suffixed label, also its base name. "A [1]"
                ' and then "A [2]" both register "A", but the first one wins, so a plain "A"
                ' resolves to the first row's code.
                validationList(name) = id
                If name.EndsWith("]", StringComparison.Ordinal) Then
                    Dim i = name.IndexOf(" [", StringComparison.Ordinal)
                    ' Requires text before " [" so that a label which is only a bracket is not
                    ' stripped.
                    If i > 0 Then
                        name = name.Substring(0, i)
                        If validationList.ContainsKey(name) = False Then
                            validationList(name) = id
                        End If
                    End If
                End If
            Next
            valueToId(col) = validationList
        Next
        Return valueToId
    End Function

    ''' <summary>
    ''' Rebuilds the column map only when it is empty and the table has validation-list handlers.
    ''' </summary>
    Friend Shared Sub LoadValidationLists(sd As DbListObject)
        If sd.ValidationListObjects.Count > 0 OrElse
           sd.HasHandlersOfValidationLists = False Then
            Exit Sub
        End If
        ReloadValidationLists(sd)
    End Sub

    ''' <summary>
    ''' Rebuilds the column-to-helper-table map by reading the list validations on the first data
    ''' row, or on the insert row of an empty table.
    ''' </summary>
    Private Shared Sub ReloadValidationLists(sd As DbListObject)

        ' COM errors are ignored; when SpecialCells finds no validated cell, rAllValidation stays
        ' Nothing and the method exits.
        On Error Resume Next
        sd.ValidationListObjects.Clear()
        Dim lo As Excel.ListObject = sd.ListObject

        Dim app As Excel.Application = lo.Application
        Dim rng As Excel.Range = lo.DataBodyRange
        If rng Is Nothing Then
            rng = lo.InsertRowRange
        End If
        Dim c As Excel.Range = rng.Rows(1)
        Dim displayAlerts As Boolean = app.DisplayAlerts
        Dim enableEvents As Boolean = app.EnableEvents
        If enableEvents Then
            app.EnableEvents = False
        End If
        If displayAlerts Then
            app.DisplayAlerts = False
        End If
        Dim rAllValidation As Excel.Range = c.SpecialCells(Excel.XlCellType.xlCellTypeAllValidation)
        If enableEvents Then
            app.EnableEvents = enableEvents
        End If
        If displayAlerts Then
            app.DisplayAlerts = displayAlerts
        End If
        If rAllValidation Is Nothing Then
            Exit Sub
        End If
        ' Converts sheet columns to 1-based list columns: a table starting in column C gives
        ' firstCol 2, so a validated cell in column E maps to list column 3.
        Dim firstCol As Integer = c.Column - 1
        For Each cValidated As Excel.Range In rAllValidation.Cells
            Dim v As Excel.Validation = cValidated.Validation
            If v Is Nothing OrElse
               v.Type <> Excel.XlDVType.xlValidateList Then
                Continue For
            End If
            Dim formula As String = v.Formula1
            Dim vList As Excel.ListObject = dbValidation.GetValidationListObject(app, formula)
            If vList Is Nothing Then
                Continue For
            End If
            Dim colName As String = lo.ListColumns(cValidated.Column - firstCol).Name
            Dim headerName As String = Nothing
            ' The map is keyed by the translated header when one exists, matching the names used
            ' by the handlers.
            If sd.HeaderTranslations.TryGetValue(colName, headerName) = False Then
                headerName = colName
            End If
            sd.ValidationListObjects(headerName) = vList.Name
        Next
    End Sub

    ''' <summary>
    ''' Accepts "=Name" or "=FUNC("Table[Col]")" and returns the table behind the name; any failure
    ''' under On Error Resume Next yields Nothing.
    ''' </summary>
    Private Shared Function GetValidationListObject(app As Excel.Application,
                                                    formula As String) As Excel.ListObject
        If String.IsNullOrEmpty(formula) OrElse
           formula.StartsWith("=", StringComparison.Ordinal) = False Then
            Return Nothing
        End If
        On Error Resume Next
        Dim listName As String
        If formula.EndsWith(")", StringComparison.Ordinal) Then
            'INDIRECT(Name)
            'extract name and trim it
            Dim j As Integer = formula.IndexOf("(", StringComparison.Ordinal)
            ' Takes the text between the first "(" and the final ")" and drops quotes:
            ' =INDIRECT("vl_s_h[name]") gives vl_s_h[name], which the next step cuts to vl_s_h.
            listName = formula.Substring(j + 1, formula.Length - j - 2).Replace("""", "")
            If (listName.IndexOf("["c) > 0) Then
                listName = listName.Substring(0, listName.IndexOf("["c))
            End If
        Else
            'Name
            listName = formula.Substring(1)
        End If
        Dim rValidation As Excel.Range = app.Range(listName)
        If rValidation Is Nothing Then
            Return Nothing
        End If
        Return rValidation.ListObject
    End Function

    ''' <summary>
    ''' Returns validation and selection-list handlers, in handler order, whose column exists in the
    ''' table and which have a connected object.
    ''' </summary>
    Private Shared Function GetValidationAndSelectionListHandlers(sd As DbListObject) As IList(Of DbHandlerInfo)
        Dim handlers As New List(Of DbHandlerInfo)
        For Each info As DbHandlerInfo In sd.Handlers
            If info.EventType <> DbHandlerInfo.DbEventType.ValidationList AndAlso
               info.EventType <> DbHandlerInfo.DbEventType.SelectionList Then
                Continue For
            End If
            Dim colNumber As Integer
            If String.IsNullOrEmpty(info.ColumnName) OrElse
               sd.ColumnNumbers.TryGetValue(info.ColumnName, colNumber) = False OrElse
               info.HandlerConnectedObject Is Nothing Then
                Continue For
            End If
            handlers.Add(info)
        Next
        Return handlers
    End Function

    ''' <summary>
    ''' Set formula validation for selected collumn
    ''' </summary>
    Private Shared Sub CreateColumnValidation(sd As DbListObject,
                                              columnName As String,
                                              validationColumn As Excel.ListColumn,
                                              formula As String)
        ' COM errors are ignored, so a failing step, such as SpecialCells with no validated cells,
        ' leaves defaults and execution continues.
        On Error Resume Next
        Dim col As Integer = sd.ColumnNumbers(columnName)
        Dim rng As Excel.Range = sd.ListObject.ListColumns(col).DataBodyRange
        If rng Is Nothing Then
            ' An empty table has no data body, so validation goes on the insert-row cell of that
            ' column.
            rng = sd.ListObject.InsertRowRange.Cells(col)
        End If
        ' A number format containing "/" marks a date-like column; the helper column is then
        ' formatted m/d/yyyy so dropdown entries look like dates.
        Dim colType As String = rng.Cells(1, 1).NumberFormat
        If String.IsNullOrEmpty(colType) = False AndAlso
           colType.Contains("/") Then
            Dim vrng As Excel.Range = validationColumn.DataBodyRange
            If vrng IsNot Nothing Then
                vrng.NumberFormat = "m/d/yyyy"
            End If
        End If
        Dim app As Excel.Application = sd.Application
        Dim enableEvents As Boolean = app.EnableEvents
        Dim displayAlerts As Boolean = app.DisplayAlerts
        If enableEvents Then
            app.EnableEvents = False
        End If
        If displayAlerts Then
            app.DisplayAlerts = False
        End If
        Dim rAllValidation As Excel.Range = rng.SpecialCells(Excel.XlCellType.xlCellTypeAllValidation)
        If enableEvents Then
            app.EnableEvents = enableEvents
        End If
        If displayAlerts Then
            app.DisplayAlerts = displayAlerts
        End If
        ' Adds a list validation when no cell in the column has one yet.
        If rAllValidation Is Nothing OrElse
           sd.Application.Intersect(rng, rAllValidation) Is Nothing Then
            rng.Validation.Add(Excel.XlDVType.xlValidateList, , , formula)
        Else
            'If validation do not match ...
            Dim allValidation As Excel.Validation = rAllValidation.Validation
            ' Replaces the validation when its type is not a list or its formula differs, ignoring
            ' case; a matching validation is kept.
            If allValidation.Type <> Excel.XlDVType.xlValidateList OrElse
               Not String.Equals(allValidation.Formula1, formula, StringComparison.OrdinalIgnoreCase) Then
                allValidation.Delete()
                rng.Validation.Add(Excel.XlDVType.xlValidateList, , , formula)
            Else
                ' Nothing to do all properly set up
            End If
        End If
    End Sub

    ''' <summary>
    ''' One column gives column 1, two give column 2 (the name after the code). With more columns,
    ''' the number remembered for this column name is used, otherwise 3 for a row-numbered
    ''' three-column table, else 1.
    ''' </summary>
    Private Shared Function GetValidationColumn(validationListObject As DbListObject, columnName As String) As Excel.ListColumn
        Dim listObject As Excel.ListObject = validationListObject.ListObject
        Dim validationCol As Integer
        Dim cols As Integer = listObject.ListColumns.Count
        Select Case cols
            Case 1 : validationCol = 1
            Case 2 : validationCol = 2
            Case Else
                ' Validation list object has more then 2 columns, find the destination column
                ' Try reading destination column in previous execution
                If validationListObject.ColumnNumbers.TryGetValue(columnName, validationCol) = False Then
                    If listObject.HasRowNumbers _
                        AndAlso cols = 3 Then
                        validationCol = 3
                    Else
                        validationCol = 1
                    End If
                End If
        End Select
        Return listObject.ListColumns(validationCol)
    End Function

    ''' <summary>
    ''' Builds a list formula such as =INDIRECT("vl_s_h[name]") using the function name in the
    ''' workbook's local language.
    ''' </summary>
    Private Shared Function GetValidationFormula(wb As Excel.Workbook, listObjectName As String, columnName As String) As String

        ' The name is looked up once and cached in the shared field for all later calls; if lookup
        ' fails, the field stays empty and the next call tries again.
        If String.IsNullOrEmpty(IndirectFunction) Then
            Dim app As Excel.Application = wb.Application
            Dim enableEvents As Boolean = app.EnableEvents
            If enableEvents Then
                app.EnableEvents = False
            End If
            Try
                ' Writes =INDIRECT(A1) into A1 of the lists sheet, reads the local form, then
                ' writes back the saved value.
                With CType(CType(wb.Worksheets("SaveToDB_Lists"), Excel.Worksheet).Cells(1, 1), Excel.Range)
                    Dim data = .Value
                    .Formula = "=INDIRECT(A1)"
                    Dim localFormula As String = .FormulaLocal
                    ' From "=INDIRECT(A1)" this takes 8 characters starting after "=", giving
                    ' "INDIRECT".
                    IndirectFunction = localFormula.Substring(1, localFormula.IndexOf("("c) - 1)
                    .Value = data
                End With
            Catch ex As COMException
            Finally
                If enableEvents Then
                    app.EnableEvents = enableEvents
                End If
            End Try
        End If
        Return String.Format(CultureInfo.InvariantCulture, "={0}(""{1}[{2}]"")", IndirectFunction, listObjectName, columnName)
    End Function

    ''' <summary>
    ''' Deletes dropdown form controls from the sheet.
    ''' </summary>
    Friend Shared Sub ClearDropDowns(ws As Excel.Worksheet)
        Dim shapes As Excel.Shapes = ws.Shapes
        ' Runs backwards so deleting a shape does not shift the indices of shapes not yet visited.
        For i = shapes.Count To 1 Step -1
            Dim shape As Excel.Shape = shapes.Item(i)
            Try
                If shape.FormControlType = Excel.XlFormControl.xlDropDown _
                   AndAlso shape.Type = MsoShapeType.msoFormControl Then
                    shape.Delete()
                End If
            Catch ex As COMException
                ' Shapes whose form control type cannot be read raise a COM error and are skipped.
                Continue For
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Keeps helper tables stacked by descending column count: wider tables above, narrower ones
    ''' below. Tables with the same column count as this one are ignored.
    ''' </summary>
    Private Shared Sub ReorderListObjects(sd As DbListObject)
        Dim sdCols As Integer = sd.ListObject.ListColumns.Count
        Dim row As Integer = 0
        Dim min As Integer = 0
        ' Acts as a not-found marker for a narrower table; if no narrower table exists, the target
        ' becomes the row after the used range plus one.
        Dim newRow As Integer = 2000000
        For Each otherListObject In DbListObjects.GetAllListObjects(sd.Worksheet)
            Dim cols As Integer = otherListObject.ListObject.ListColumns.Count
            If cols < sdCols Then
                row = otherListObject.Range.Row
                If newRow > row Then
                    newRow = row
                End If
            ElseIf cols > sdCols Then
                row = otherListObject.Range.Row
                If min < row Then
                    min = row
                End If
            End If
        Next
        row = sd.Range.Row
        ' Moves the table when it sits at or above a wider table, or at or below a narrower one.
        ' Example: a 3-column table at row 1, a 1-column table at row 10 and a new 2-column table
        ' at row 20 give min 1 and newRow 10, so the rows from 20 are cut and inserted at row 10.
        If row <= min _
           OrElse row >= newRow Then
            If newRow = 2000000 Then
                With sd.Worksheet.UsedRange
                    newRow = .Row + .Rows.Count + 1
                End With
            End If
            ' Covers the table's rows plus one extra row below it.
            Dim rangeAddress As String = String.Format(CultureInfo.InvariantCulture, "{0}:{1}", row, row + sd.Range.Rows.Count)
            sd.Worksheet.Range(rangeAddress).Cut()
            sd.Worksheet.Range(String.Format(CultureInfo.InvariantCulture, "{0}:{0}", newRow)).Insert(Excel.XlDirection.xlDown)
        End If
    End Sub

    ''' <summary>
    ''' Caches values per formula in the workbook; the list is stored before filling, and a cached
    ''' formula returns the same list without reloading.
    ''' </summary>
    Friend Shared Function GetValidationValues(dbWorkbook As DbWorkbook, formula As String) As Global.System.ComponentModel.BindingList(Of Object)
        Dim values As Global.System.ComponentModel.BindingList(Of Object) = Nothing
        If dbWorkbook.FormulaValidationValues.TryGetValue(formula, values) = False Then
            values = New Global.System.ComponentModel.BindingList(Of Object)
            dbWorkbook.FormulaValidationValues(formula) = values
            dbValidation.GetValidationValues(dbWorkbook.Workbook.Application, formula, values)
        End If
        Return values
    End Function

    ''' <summary>
    ''' Load values of a named range / list for validation
    ''' </summary>
    ''' <param name="app">The workbook app context</param>
    ''' <param name="formula">the validation formula</param>
    ''' <param name="values">Validation values list</param>
    Private Shared Sub GetValidationValues(app As Excel.Application, formula As String, values As IList(Of Object))
        ' Literal lists (without "=") are split directly; otherwise the formula goes to
        ' Application.Range, and any COM error ends the fill silently.
        On Error Resume Next
        If String.IsNullOrEmpty(formula) Then
            Exit Sub
        End If
        If formula.StartsWith("=", StringComparison.Ordinal) = False Then
            dbValidation.GetValidationListValues(formula, values)
            Exit Sub
        End If
        Dim rValidation As Excel.Range = app.Range(formula)
        If rValidation Is Nothing Then
            Exit Sub
        End If
        Dim vValidation(,) As Object
        ' A single cell returns a scalar, so it is wrapped in a 0-based one-by-one array; only the
        ' first column is read.
        If rValidation.Cells.Count > 1 Then
            'or set as data
            vValidation = rValidation.Value
        Else
            'or set as text
            ReDim vValidation(0, 0)
            vValidation(0, 0) = rValidation.Value
        End If
        Dim keyCol As Integer = vValidation.GetLowerBound(1)
        Dim emptyAdded As Boolean = False
        For r = vValidation.GetLowerBound(0) To vValidation.GetUpperBound(0)
            If vValidation(r, keyCol) Is Nothing Then
                ' Consecutive and scattered blanks collapse into a single "" entry.
                If emptyAdded Then
                    Continue For
                End If
                emptyAdded = True
                values.Add("")
            Else
                values.Add(vValidation(r, keyCol))
            End If
        Next
    End Sub


    ''' <summary>
    ''' Load validation list from forumula
    ''' </summary>
    ''' <param name="formula">the validation formula</param>
    ''' <param name="values">Validation values list</param>
    Private Shared Sub GetValidationListValues(formula As String, values As IList(Of Object))
        'Obtain list separator from regional settings 
        Dim listSeparator As String = CultureInfo.CurrentCulture.TextInfo.ListSeparator
        ' Falls back to a comma when the culture defines no list separator.
        If String.IsNullOrEmpty(listSeparator) Then
            listSeparator = ","
        End If
        ' Commas and semicolons both become the culture separator, and the split uses its first
        ' character: with ";" the text "a,b;c" yields a, b and c, without trimming spaces.
        formula = Replace(Replace(formula, ",", listSeparator), ";", listSeparator)
        Dim l As String() = formula.Split(listSeparator(0))
        For i As Integer = 0 To l.Length - 1
            Dim item As String = l(i)
            values.Add(item)
        Next


    End Sub

End Class
End Namespace
