' Tracks which rows of database-bound Excel tables were loaded and then edited, so that only real
' changes are written back to the source. Reload decides whether a table is editable and snapshots
' its key and formula columns into the hidden SaveToDB_LoadedID sheet. Update then records edited
' row numbers in the in-memory UpdatedIDs map, and SaveCache flushes that map into the hidden
' SaveToDB_UpdatedID sheet. At save time GetSaveChangeQueryBuilder compares the current table with
' the sorted snapshot and passes insert, update and delete calls to a query builder, which
' SaveChanges runs. The memory map and both hidden sheets use the list names built by GetListName,
' so sheet renames, moves and deletions must rewrite or clear all three together.
Imports Galtario.ExcelStorage
Imports Galtario.Data
Imports Galtario.Core

Namespace SaveToDB

    ''' <summary>
    ''' Every member is Shared. UpdatedIDs maps workbook name to list name to a set of edited row
    ''' numbers, and WarnedObjects holds each DatabaseObjectKey already warned about, compared
    ''' case-insensitively. That state therefore lasts the whole session and is shared by every open
    ''' workbook.
    ''' </summary>
    Friend NotInheritable Class DbChangeCache

        ''' <summary>
        ''' The private constructor keeps the class from being instantiated, so all access goes
        ''' through its Shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        'keep in memory changed IDs for database objects
        Private Shared UpdatedIDs As New Dictionary(Of String, IDictionary(Of String, ISet(Of Integer)))

        ''' <summary>
        ''' Cached warned objects by DatabaseObjectKey
        ''' </summary>
        Private Shared WarnedObjects As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

#Region " ListName "

        ''' <summary>
        ''' Builds the key used for a table in the memory map and in both hidden sheets. For
        ''' example, QueryObject dbo.Orders on sheet Sheet1 gives "IDs of object [dbo.Orders] on
        ''' sheet [Sheet1]". The fixed "] on sheet [" part is what SheetDelete and SheetRename
        ''' search for, so both overloads must keep this exact format.
        ''' </summary>
        Private Shared Function GetListName(ByVal sd As DbListObject) As String

            Return String.Format(System.Globalization.CultureInfo.InvariantCulture, "IDs of object [{0}] on sheet [{1}]", sd.QueryObject, sd.LastSheetName)
        End Function

        ''' <summary>
        ''' Gives the same key from explicit names. ListObjectSheetMove uses it to build the old and
        ''' new names, because the table's stored sheet name cannot give both.
        ''' </summary>
        Private Shared Function GetListName(ByVal queryObject As String, ByVal sheetName As String) As String

            Return String.Format(System.Globalization.CultureInfo.InvariantCulture, "IDs of object [{0}] on sheet [{1}]", queryObject, sheetName)
        End Function

#End Region

#Region " UpdatedIDs "

        ''' <summary>
        ''' Drops the in-memory edited-row sets kept under this workbook's name. The hidden sheets
        ''' are not touched, so edits that SaveCache has not flushed are lost.
        ''' </summary>
        Friend Shared Sub AddInRemoved(ByVal wb As Microsoft.Office.Interop.Excel.Workbook)
            UpdatedIDs.Remove(wb.Name)
        End Sub

        ''' <summary>
        ''' Runs only for enabled workbooks that have both hidden sheets. The flush comes first, so
        ''' that edits still in memory reach the SaveToDB_UpdatedID sheet before its lists are
        ''' looked up and cleared.
        ''' </summary>
        Friend Shared Sub SheetDelete(ByVal wb As Microsoft.Office.Interop.Excel.Workbook,
                                      ByVal names As String())

            'named sheet deleted
            If Not AddInGlobal.AddInEnabled(wb) OrElse
               Not AddInGlobal.WorksheetExists(wb, "SaveToDB_LoadedID") OrElse
               Not AddInGlobal.WorksheetExists(wb, "SaveToDB_UpdatedID") Then Exit Sub

            'save updated IDs
            SaveCache(wb)

            ' Each deleted sheet name is matched by the key suffix, for example "] on sheet
            ' [Sheet2]". The first list name found in SaveToDB_LoadedID is then cleared from both
            ' hidden sheets.
            For Each sheetName In names
                Dim foundListName = WorkbookAsDB.FindFirstListName(wb, "SaveToDB_LoadedID",
                    String.Format(System.Globalization.CultureInfo.InvariantCulture, "] on sheet [{0}]", sheetName))

                'if we have found anything, clear existing data
                If foundListName IsNot Nothing Then
                    ' Both sheets are cleared under the same name, so no updated IDs are left
                    ' without a loaded snapshot to compare against.
                    WorkbookAsDB.ClearData(wb, "SaveToDB_LoadedID", foundListName)
                    WorkbookAsDB.ClearData(wb, "SaveToDB_UpdatedID", foundListName)
                End If
            Next
        End Sub

        ''' <summary>
        ''' SaveCache runs first and removes flushed entries from memory, so no in-memory key keeps
        ''' the old sheet name. Only the persisted lists are then renamed.
        ''' </summary>
        Friend Shared Sub SheetRename(ByVal wb As Microsoft.Office.Interop.Excel.Workbook,
                                      ByVal oldSheetName As String,
                                      ByVal newSheetName As String)

            'named sheet renamed
            If Not AddInGlobal.AddInEnabled(wb) OrElse
               Not AddInGlobal.WorksheetExists(wb, "SaveToDB_LoadedID") OrElse
               Not AddInGlobal.WorksheetExists(wb, "SaveToDB_UpdatedID") Then Exit Sub

            'save updated IDs
            SaveCache(wb)

            ' Suffix replacement renames every list on the old sheet at once. For example, "] on
            ' sheet [Old]" becomes "] on sheet [New]" in both hidden sheets.
            WorkbookAsDB.ChangeListName(wb, "SaveToDB_LoadedID",
                String.Format(System.Globalization.CultureInfo.InvariantCulture, "] on sheet [{0}]", oldSheetName),
                String.Format(System.Globalization.CultureInfo.InvariantCulture, "] on sheet [{0}]", newSheetName))

            WorkbookAsDB.ChangeListName(wb, "SaveToDB_UpdatedID",
                String.Format(System.Globalization.CultureInfo.InvariantCulture, "] on sheet [{0}]", oldSheetName),
                String.Format(System.Globalization.CultureInfo.InvariantCulture, "] on sheet [{0}]", newSheetName))
        End Sub

        ''' <summary>
        ''' Moves the cached data of a single table. It replaces full list names rather than
        ''' suffixes, so other tables on the old sheet keep their keys.
        ''' </summary>
        Friend Shared Sub ListObjectSheetMove(ByVal sd As DbListObject, ByVal oldSheetName As String, ByVal newSheetName As String)

            Dim wb = sd.Workbook

            If Not AddInGlobal.AddInEnabled(wb) OrElse
               Not AddInGlobal.WorksheetExists(wb, "SaveToDB_LoadedID") OrElse
               Not AddInGlobal.WorksheetExists(wb, "SaveToDB_UpdatedID") Then Exit Sub

            'save updated IDs on the list object before moving it
            SaveCache(wb)

            ' Both names use sd.QueryObject, so only the sheet part of the key changes.
            Dim oldListName = GetListName(sd.QueryObject, oldSheetName)
            Dim newListName = GetListName(sd.QueryObject, newSheetName)

            'change listname in SaveToDB_LoadedID
            WorkbookAsDB.ChangeListName(wb, "SaveToDB_LoadedID", oldListName, newListName)

            'change listname in SaveToDB_UpdatedID
            WorkbookAsDB.ChangeListName(wb, "SaveToDB_UpdatedID", oldListName, newListName)
        End Sub

#End Region

#Region " Reload "

        Friend Shared Function IsLocalhostUrl(url As String) As Boolean

            If String.IsNullOrEmpty(url) Then Return False
            If url.StartsWith("http://localhost/", StringComparison.Ordinal) OrElse
                url.StartsWith("http://127.0.0.1/", StringComparison.Ordinal) Then Return True
            Return False
        End Function

        Friend Shared Function IsLocalhostServer(server As String) As Boolean

            If String.IsNullOrEmpty(server) Then Return False
            ' "." alone or "." followed by a backslash and an instance name counts as local. A
            ' name such as ".net" does not.
            If server.StartsWith(".", StringComparison.Ordinal) AndAlso
               (server.Equals(".", StringComparison.Ordinal) OrElse
                server.StartsWith(".\", StringComparison.Ordinal)) Then Return True
            If server.StartsWith("localhost", StringComparison.Ordinal) AndAlso
               (server.Equals("localhost", StringComparison.Ordinal) OrElse
                server.StartsWith("localhost\", StringComparison.Ordinal) OrElse
                server.StartsWith("localhost;", StringComparison.Ordinal) OrElse
                server.StartsWith("localhost:", StringComparison.Ordinal)) Then Return True
            If server.StartsWith("127.0.0.1", StringComparison.Ordinal) AndAlso
               (server.Equals("127.0.0.1", StringComparison.Ordinal) OrElse
                server.StartsWith("127.0.0.1\", StringComparison.Ordinal) OrElse
                server.StartsWith("127.0.0.1;", StringComparison.Ordinal) OrElse
                server.StartsWith("127.0.0.1:", StringComparison.Ordinal)) Then Return True
            ' Named pipes on the local machine match by exact case. LocalDB names match in any
            ' case, for example "(LocalDB)\MSSQLLocalDB".
            If server.StartsWith("np:\\.\pipe\", StringComparison.Ordinal) OrElse
               server.StartsWith("(localdb)\", StringComparison.OrdinalIgnoreCase) Then Return True
            Return False
        End Function

        ''' <summary>
        ''' Public entry point after a table is (re)loaded. Updated IDs are always cleared. The old
        ''' snapshot is kept until the rebuild, and it is removed when the rebuild stores nothing
        ''' new.
        ''' </summary>
        Friend Shared Sub Reload(ByVal sd As DbListObject, ByRef message As String)

            ' IsEditable is reset before any check, so every early exit below leaves the table
            ' non-editable.
            sd.IsEditable = False

            If sd.IsPivotTable = True OrElse
               Not AddInGlobal.AddInEnabled(sd.Workbook) OrElse
               Not AddInGlobal.WorksheetExists(sd.Workbook, "SaveToDB_LoadedID") OrElse
               Not AddInGlobal.WorksheetExists(sd.Workbook, "SaveToDB_UpdatedID") Then Exit Sub

            ' Passing False keeps the SaveToDB_LoadedID data while clearing SaveToDB_UpdatedID and
            ' the memory entry. The snapshot is then either overwritten by the rebuild or removed
            ' on the next line.
            RemoveSavedData(sd, False)

            Dim saved = False
            Reload(sd, message, saved)
            ' The saved flag is set only when a new snapshot was written. Merge mode and failed
            ' checks therefore leave no loaded data behind.
            If Not saved Then RemoveLoadedIDsData(sd)
        End Sub

        ''' <summary>
        ''' Save flags in workbook memory before save
        ''' </summary>
        ''' <param name="sd"></param>
        Friend Shared Sub Reload(ByVal sd As DbListObject, ByRef message As String, ByRef saved As Boolean)

            ' On a configuration problem, message may carry a warning, but only the first time for
            ' this object key. The table stays non-editable.
            If Not CheckSaveConfigurationErrors(sd, message) Then Exit Sub

            ' Saving runs in one of four mutually distinct modes: merge, all three procedures,
            ' direct table or view, or OData.
            Dim byMerge = sd.IsSavedByMerge

            ' This requires all of INSERT, UPDATE and DELETE procedures and no merge. Two out of
            ' three has already been rejected by CheckSaveConfigurationErrors.
            Dim allSaveableByProcedures =
                Not byMerge AndAlso
                Not String.IsNullOrEmpty(sd.InsertProcedure) AndAlso
                Not String.IsNullOrEmpty(sd.UpdateProcedure) AndAlso
                Not String.IsNullOrEmpty(sd.DeleteProcedure)

            Dim isTriggeredView = String.Equals(sd.EditProcedureType, "TRIGGERED VIEW", StringComparison.OrdinalIgnoreCase)

            Dim isOData = sd.ObjectType.IsOData

            ' Tables and updatable or triggered views qualify only when no full procedure set is
            ' configured, so procedures take precedence over direct table writes.
            Dim isSaveable =
                    Not byMerge AndAlso
                    Not allSaveableByProcedures AndAlso
                    (sd.ObjectType.IsDbTable OrElse isTriggeredView OrElse
                    String.Equals(sd.EditProcedureType, "UPDATABLE VIEW", StringComparison.OrdinalIgnoreCase))

            ' Starts as False and becomes True only for the triggered-view, procedure or OData
            ' modes on a connection that reports itself as local. The branches below may narrow or
            ' widen it further.
            Dim isSaveableConnection = False

            If byMerge OrElse allSaveableByProcedures OrElse isSaveable OrElse isOData Then

                isSaveableConnection =
                    (isTriggeredView OrElse allSaveableByProcedures OrElse isOData) AndAlso
                    sd.Connection.IsLocalhost

                Dim tgtLo = sd.ListObject
                ' Maps header text to column index. It is shared by every field check below.
                Dim columns = tgtLo.GetColumnNumbers

                ' Merge mode needs no snapshot, because every row is sent at save time. It only
                ' checks that the merge target can accept the table's columns.
                If byMerge Then
                    'add all fields of the target, or only insert procedure parameters to merge
                    Dim insertObject = sd.GetInsertObject
                    ' When the insert object cannot be found, nothing is set, so the table stays
                    ' non-editable and, back in Reload, no snapshot is kept.
                    If insertObject IsNot Nothing Then
                        If insertObject.ObjectType.IsDbTable Then
                            'add table fields to be merged
                            If Not AddTableFieldsToMerge(sd, columns, insertObject.Fields, message) Then Exit Sub
                        ElseIf insertObject.ObjectType.IsDbRoutine OrElse
                            insertObject.ObjectType.IsDbCode Then
                            ' A routine or code target without parameters has nothing to bind, so
                            ' merge editing is refused.
                            If insertObject.Parameters.Count = 0 Then Exit Sub
                            'add parameters to be given to the merge function
                        Else
                            Exit Sub
                        End If

                        ' Merge mode becomes editable here without setting saved, so the
                        ' two-argument Reload still clears any old loaded data.
                        sd.IsEditable = True
                        Exit Sub
                    End If
                Else
                    'add loadable columns for all fields of the target table
                    Dim fieldsToSave As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

                    ' Procedure mode: the delete target decides the key columns kept in the
                    ' snapshot, and the update target adds formula columns.
                    If allSaveableByProcedures Then
                        Dim deleteObject = sd.GetDeleteObject
                        Dim updateObject = sd.GetUpdateObject
                        ' Both objects must resolve. Otherwise the table stays non-editable.
                        If deleteObject Is Nothing OrElse
                           updateObject Is Nothing Then Exit Sub

                        ' AndAlso binds tighter than OrElse. The result is therefore (previous
                        ' value AndAlso local server) OrElse the server equals the literal name,
                        ' and that literal match alone makes the connection count as saveable.
                        isSaveableConnection =
                            isSaveableConnection AndAlso
                            IsLocalhostServer(sd.Connection.Server) OrElse
                            (String.Equals(sd.Connection.Server, "dbserver.example", StringComparison.Ordinal))

                        ' Unless the connection counts as saveable, routine targets are refused
                        ' whenever DbConnectedObjectInfo.isXE is set. The same check repeats for
                        ' the update and insert targets.
                        If Not isSaveableConnection Then
                            If deleteObject.ObjectType.IsDbRoutine AndAlso
                               DbConnectedObjectInfo.isXE Then Exit Sub
                        End If

                        'delete only needs the primary key
                        If deleteObject.ObjectType.IsDbTable Then
                            'add table fields to be saved
                            If Not AddTableFieldsToSave(sd, columns, deleteObject.Fields, fieldsToSave, message) Then Exit Sub
                        ElseIf deleteObject.ObjectType.IsDbRoutine OrElse
                               deleteObject.ObjectType.IsDbCode Then
                            'add parameters to the saveable fields
                            If Not AddProcedureFieldsToSave(sd, columns, deleteObject.Parameters, fieldsToSave, message) Then Exit Sub
                        Else
                            Exit Sub
                        End If

                        If Not isSaveableConnection Then
                            If updateObject.ObjectType.IsDbRoutine AndAlso
                               DbConnectedObjectInfo.isXE Then Exit Sub
                        End If

                        ' The AddTableFieldsToSave call runs only when
                        ' DbObjectInfo.EqualSchemaNameType reports that the two objects differ.
                        ' When they are the same, the fields added in the delete step stand.
                        If updateObject.ObjectType.IsDbTable Then
                            'add table fields to be saved
                            If Not DbObjectInfo.EqualSchemaNameType(deleteObject, updateObject) AndAlso
                               Not AddTableFieldsToSave(sd, columns, deleteObject.Fields, fieldsToSave, message) Then Exit Sub
                        ElseIf deleteObject.ObjectType.IsDbRoutine OrElse
                               deleteObject.ObjectType.IsDbCode Then
                            'add formula parameters to the saveable fields
                            If Not AddProcedureFormulaFieldsToSave(sd, columns, updateObject.Parameters, fieldsToSave, message) Then Exit Sub
                        Else
                            Exit Sub
                        End If

                        ' The insert target is checked by its type alone, since no insert fields
                        ' are needed in the snapshot.
                        If sd.InsertProcedureType.IsDbRoutine AndAlso
                           Not isSaveableConnection AndAlso
                           DbConnectedObjectInfo.isXE Then Exit Sub

                    ElseIf isSaveable Then
                        'triggered view and updatable view
                        isSaveableConnection =
                            isSaveableConnection AndAlso
                            IsLocalhostServer(sd.Connection.Server) OrElse
                            String.Equals(sd.Connection.Server, "dbserver.example", StringComparison.Ordinal)

                        ' Only triggered views are limited by the isXE flag. Plain tables and
                        ' updatable views pass on any connection.
                        If Not isSaveableConnection AndAlso isTriggeredView AndAlso
                           DbConnectedObjectInfo.isXE Then Exit Sub

                        'add table fields to be saved
                        If Not AddTableFieldsToSave(sd, columns, sd.Fields, fieldsToSave, message) Then Exit Sub

                    ElseIf sd.Connection.Provider.Server.IsOData Then
                        ' OData narrows the flag using the service URL instead of the server name.
                        isSaveableConnection =
                            isSaveableConnection AndAlso
                            IsLocalhostUrl(sd.Connection.ServiceUrl)

                        If Not isSaveableConnection AndAlso
                           (DbConnectedObjectInfo.isXE OrElse DbConnectedObjectInfo.isPE) Then Exit Sub

                        ' OData rows are identified by their edit link column, so that is the only
                        ' field the snapshot keeps.
                        fieldsToSave.Add("_EditLink")
                    End If

                    'make a snapshot of the loaded data in a hidden worksheet
                    If fieldsToSave.Count > 0 Then
                        ' An empty fieldsToSave leaves the table non-editable and saved False, so
                        ' the old snapshot is removed by the caller.
                        Dim listName = GetListName(sd)
                        Dim range = tgtLo.HeaderRowAndDataBodyRange

                        ' Only the chosen columns, plus the header, are copied into the hidden
                        ' sheet under this table's list name. BuildCommands later sorts and
                        ' compares this copy.
                        WorkbookAsDB.SaveDbRange(sd.Workbook, "SaveToDB_LoadedID", listName, range, fieldsToSave)

                        sd.IsEditable = True

                        saved = True
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns False when saving cannot work. A message is set at most once per
        ''' DatabaseObjectKey per session, so repeated reloads fail silently after the first
        ''' warning.
        ''' </summary>
        Private Shared Function CheckSaveConfigurationErrors(ByVal sd As DbListObject, ByRef message As String) As Boolean

            ' Counts configured procedures. For example, INSERT and UPDATE set with DELETE empty
            ' gives 2.
            Dim procedureCount As Integer =
                If(String.IsNullOrEmpty(sd.InsertProcedure), 0, 1) +
                If(String.IsNullOrEmpty(sd.UpdateProcedure), 0, 1) +
                If(String.IsNullOrEmpty(sd.DeleteProcedure), 0, 1)

            ' Exactly two procedures is always rejected, whatever the object type.
            If procedureCount = 2 Then
                If Not WarnedObjects.Contains(sd.DatabaseObjectKey) Then
                    message = LocalizationManager.GetString("The query from {0} {1}\r\ndoes not contain all of INSERT, UPDATE and DELETE procedures.\r\nTable data changes are not saveable.", sd.Connection.Database, sd.QueryObject)
                    WarnedObjects.Add(sd.DatabaseObjectKey)
                End If

                Return False

            ElseIf procedureCount = 1 AndAlso String.IsNullOrEmpty(sd.InsertProcedure) Then
                ' This branch is reached when only UPDATE or only DELETE is set. INSERT alone
                ' falls through, because that is the merge configuration.
                If Not WarnedObjects.Contains(sd.DatabaseObjectKey) Then
                    message = LocalizationManager.GetString("The merge table, procedure, or code must be specified in the INSERT_PROCEDURE field.\r\nTable data changes are not mergable.", sd.Connection.Database, sd.QueryObject)
                    WarnedObjects.Add(sd.DatabaseObjectKey)
                End If

                Return False

            ElseIf sd.ObjectType.IsDbTable OrElse
                sd.ObjectType.IsOData OrElse
                procedureCount = 3 Then
                'check if RowNumbers=True within the connection
                Dim lo = sd.ListObject

                ' Row numbers are required because the first table column is the key that links
                ' table rows to snapshot rows.
                If Not lo.HasRowNumbers Then
                    If Not WarnedObjects.Contains(sd.DatabaseObjectKey) AndAlso
                        sd.Worksheet.Name <> "SaveToDB_Lists" Then
                        ' The Yes/No prompt appears only for query-backed tables with alerts on.
                        ' Otherwise the warning is returned through message, and the
                        ' SaveToDB_Lists sheet is never warned about.
                        If lo.Application.DisplayAlerts AndAlso
                            lo.SourceType = Microsoft.Office.Interop.Excel.XlListObjectSourceType.xlSrcQuery Then
                            If MsgBox(LocalizationManager.GetString("The editable query from {0} {1}\r\ndoes not include row numbers.\r\nTable data changes are not saveable.\r\n\r\nTo include row numbers later,\r\nturn on this feature in the Excel Data Connection Properties dialog\r\nor use Reload, Configure Query Connection at the SaveToDB tab.\r\n\r\nDo you want to include row numbers now (refresh required)?", sd.Connection.Database, sd.QueryObject),
                                      MsgBoxStyle.Exclamation + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then

                                ' Even after Yes the function still returns False. The new
                                ' row-number column only appears after a refresh, which triggers
                                ' Reload again.
                                lo.QueryTable.RowNumbers = True
                            End If
                        Else
                            message = LocalizationManager.GetString("The editable query from {0} {1}\r\ndoes not include row numbers.\r\nTable data changes are not saveable.\r\n\r\nTo include row numbers later,\r\nturn on this feature in the Excel Data Connection Properties dialog\r\nor use Reload, Configure Query Connection at the SaveToDB tab.", sd.Connection.Database, sd.QueryObject)
                        End If
                        WarnedObjects.Add(sd.DatabaseObjectKey)
                    End If

                    Return False
                End If
            End If

            ' Procedure-only objects with no configured procedures, and merge setups, pass without
            ' the row-number check.
            Return True
        End Function

        ''' <summary>
        ''' Every procedure parameter must be covered by a table column, a context parameter, or a
        ''' same-named parameter of the query's own routine. Found columns are added to
        ''' fieldsToSave, and the first uncovered parameter fails the whole check.
        ''' </summary>
        Private Shared Function AddProcedureFieldsToSave(ByVal sd As DbListObject,
                                                    ByVal headers As IDictionary(Of String, Integer),
                                                     ByVal parameters As IList(Of DbParameterInfo),
                                                        ByVal fieldsToSave As ISet(Of String),
                                                        ByRef message As String) As Boolean
            For Each param As DbParameterInfo In parameters

                If headers.ContainsKey(param.Name) Then
                    fieldsToSave.Add(param.Name)
                    Continue For
                End If

                'context parameter defaults are OK
                If param.IsContextParameter Then Continue For

                If sd.ObjectType.IsDbRoutine OrElse
               sd.ObjectType.IsDbCode Then

                    ' For a routine or code query, a parameter also present on the query itself is
                    ' accepted even without a column.
                    Dim unchangedParam As DbParameterInfo = sd.GetParameterByName(param.Name)
                    If unchangedParam IsNot Nothing Then Continue For

                End If

                ' The message names sd.DeleteProcedure because this check is only called for the
                ' delete target.
                If Not WarnedObjects.Contains(sd.DatabaseObjectKey) Then
                    message = LocalizationManager.GetString("The query from {0} {1}\r\ndoes not contain the column '{2}'\r\nrequired for the delete procedure '{3}'.\r\nTable data changes are not saveable.", sd.Connection.Database, sd.QueryObject, param.Name, sd.DeleteProcedure)
                    WarnedObjects.Add(sd.DatabaseObjectKey)
                End If

                Return False

            Next

            Return True
        End Function

        ''' <summary>
        ''' Only for procedure update targets
        ''' </summary>
        ''' <param name="sd"></param>
        ''' <param name="headers"></param>
        ''' <param name="parameters"></param>
        ''' <param name="fieldsToSave"></param>
        ''' <param name="message"></param>
        ''' <returns></returns>
        Private Shared Function AddProcedureFormulaFieldsToSave(ByVal sd As DbListObject,
                                                            ByVal headers As IDictionary(Of String, Integer),
                                                            ByVal parameters As IList(Of DbParameterInfo),
                                                       ByVal fieldsToSave As ISet(Of String),
                                                        ByRef message As String) As Boolean

            ' With no data rows there are no formulas to inspect, so nothing is added and the
            ' check passes.
            Dim tgtRange = sd.ListObject.DataBodyRange

            If tgtRange Is Nothing Then Return True

            Dim column = 0

            ' Only parameters whose column holds a formula in the first data row are kept. Their
            ' calculated values must be snapshotted so BuildCommands can notice when a
            ' recalculation changed them.
            For Each param As DbParameterInfo In parameters

                'check if param name is between headers
                If headers.TryGetValue(param.Name, column) Then

                    'in case of formulas, add field
                    If Left(CStr(DirectCast(tgtRange.Cells(1, column), Microsoft.Office.Interop.Excel.Range).FormulaR1C1), 1) = "=" Then
                        fieldsToSave.Add(param.Name)
                    End If

                    'save rownum too
                ElseIf String.Equals(param.Name, "rownum", StringComparison.OrdinalIgnoreCase) OrElse
                        String.Equals(param.Name, "rownum2", StringComparison.OrdinalIgnoreCase) Then

                    ' rownum and rownum2 parameters are kept even without a matching header.
                    ' BuildCommands compares them against the row's position.
                    fieldsToSave.Add(param.Name)

                End If

            Next

            Return True
        End Function

        ''' <summary>
        ''' Chooses key columns in three tiers. Visible primary keys are used first, then the
        ''' identity column, then every visible non-computed column. Formula columns are added in
        ''' every tier. For example, primary key Id plus a formula column Total gives {Id, Total}.
        ''' It returns False only when a primary-key or identity column is missing from the headers.
        ''' </summary>
        Private Shared Function AddTableFieldsToSave(ByVal sd As DbListObject,
                                                    ByVal headers As IDictionary(Of String, Integer),
                                                     ByVal fields As IList(Of DbFieldInfo),
                                                        ByVal fieldsToSave As ISet(Of String),
                                                        ByRef message As String) As Boolean
            Dim isKeyVisible As Boolean = False

            Dim tgtRange = sd.ListObject.DataBodyRange

            Dim column = 0

            For Each field As DbFieldInfo In fields

                If headers.TryGetValue(field.Name, column) Then

                    ' Primary keys are kept whether they hold values or formulas, and seeing one
                    ' ends the search after this loop.
                    If field.IsPrimaryKey Then
                        'in case of primary keys, add all regardless of formula or value
                        fieldsToSave.Add(field.Name)

                        isKeyVisible = True

                    ElseIf tgtRange IsNot Nothing Then
                        ' Reading the formula through COM can fail. The column is then silently
                        ' left out rather than failing the check.
                        Try
                            'in case of formulas, add field
                            Dim formula = CStr(DirectCast(tgtRange.Cells(1, column), Microsoft.Office.Interop.Excel.Range).FormulaR1C1)

                            If Not String.IsNullOrEmpty(formula) AndAlso formula.Chars(0) = "="c Then
                                fieldsToSave.Add(field.Name)
                            End If

                        Catch ex As Exception

                        End Try

                    End If

                ElseIf field.IsPrimaryKey Then
                    'in case of a missing primary key column, do not save any fields
                    If Not WarnedObjects.Contains(sd.DatabaseObjectKey) AndAlso
                        sd.Worksheet.Name <> "SaveToDB_Lists" Then
                        message = LocalizationManager.GetString("The select query from {0} {1}\r\ndoes not contain the primary key column '{2}'.\r\nTable data changes are not saveable.", sd.Connection.Database, sd.QueryObject, field.Name)
                        WarnedObjects.Add(sd.DatabaseObjectKey)
                    End If

                    ' A single hidden primary-key column makes the whole table unsaveable.
                    Return False

                End If

            Next

            If isKeyVisible Then Return True

            ' Second tier, reached only when the table has no primary key. The identity column
            ' must be visible if it exists.
            For Each field As DbFieldInfo In fields
                If field.IsIdentity Then
                    If headers.ContainsKey(field.Name) Then
                        fieldsToSave.Add(field.Name)
                        isKeyVisible = True
                    Else
                        If Not WarnedObjects.Contains(sd.DatabaseObjectKey) AndAlso
                        sd.Worksheet.Name <> "SaveToDB_Lists" Then
                            message = LocalizationManager.GetString("The select query from {0} {1}\r\ndoes not contain the identity column '{2}'.\r\nTable data changes are not saveable.", sd.Connection.Database, sd.QueryObject, field.Name)
                            WarnedObjects.Add(sd.DatabaseObjectKey)
                        End If
                        Return False
                    End If
                End If
            Next

            If isKeyVisible Then Return True

            ' Last tier: without key or identity, every visible non-computed column becomes part
            ' of the row identity.
            For Each field As DbFieldInfo In fields
                If Not field.IsComputed AndAlso headers.ContainsKey(field.Name) Then
                    fieldsToSave.Add(field.Name)
                End If
            Next

            Return True
        End Function

        ''' <summary>
        ''' Merge needs every primary-key column, either as a table column or as a command value. A
        ''' target with no known fields fails without any message.
        ''' </summary>
        Private Shared Function AddTableFieldsToMerge(ByVal sd As DbListObject,
                                                     ByVal headers As IDictionary(Of String, Integer),
                                                      ByVal fields As IList(Of DbFieldInfo),
                                                         ByRef message As String) As Boolean

            If fields.Count = 0 Then Return False

            For Each field As DbFieldInfo In fields
                If field.IsPrimaryKey Then
                    'in case of a missing primary key column, do not save any fields
                    If Not headers.ContainsKey(field.Name) AndAlso
                        Not sd.CommandValues.ContainsKey(field.Name) Then
                        If Not WarnedObjects.Contains(sd.DatabaseObjectKey) Then
                            message = LocalizationManager.GetString("The select query from {0} {1}\r\ndoes not contain the primary key column '{2}'.\r\nTable data changes are not saveable.", sd.Connection.Database, sd.QueryObject, field.Name)
                            WarnedObjects.Add(sd.DatabaseObjectKey)
                        End If

                        Return False

                    End If
                End If
            Next

            Return True
        End Function

        ''' <summary>
        ''' Public variant that discards the snapshot as well as the updated IDs.
        ''' </summary>
        Friend Shared Sub RemoveSavedData(ByVal sd As DbListObject)
            RemoveSavedData(sd, True)
        End Sub

        ''' <summary>
        ''' removeLoadedData False is used by Reload, which rewrites the snapshot itself. The memory
        ''' entry is removed in both cases.
        ''' </summary>
        Private Shared Sub RemoveSavedData(ByVal sd As DbListObject, ByVal removeLoadedData As Boolean)

            Dim wb = sd.Workbook

            Dim listName = GetListName(sd)

            If AddInGlobal.WorksheetExists(wb, "SaveToDB_UpdatedID") Then
                WorkbookAsDB.ClearData(wb, "SaveToDB_UpdatedID", listName)
            End If

            'clear the saved data if loaded data is discarded
            If removeLoadedData AndAlso AddInGlobal.WorksheetExists(wb, "SaveToDB_LoadedID") Then
                WorkbookAsDB.ClearData(wb, "SaveToDB_LoadedID", listName)
            End If

            Dim updatedIDDict As IDictionary(Of String, ISet(Of Integer)) = Nothing
            If UpdatedIDs.TryGetValue(wb.Name, updatedIDDict) Then
                updatedIDDict.Remove(listName)
            End If

        End Sub

        ''' <summary>
        ''' Removes only the snapshot list. Updated IDs have to be cleared separately.
        ''' </summary>
        Friend Shared Sub RemoveLoadedIDsData(ByVal sd As DbListObject)

            Dim wb = sd.Workbook

            Dim listName = GetListName(sd)

            WorkbookAsDB.ClearData(wb, "SaveToDB_LoadedID", listName)
        End Sub

        ''' <summary>
        ''' Persists each table's in-memory row set into the SaveToDB_UpdatedID sheet and then drops
        ''' it from memory. A later GetUpdatedIDs reloads it from the sheet.
        ''' </summary>
        Friend Shared Sub SaveCache(ByVal wb As Microsoft.Office.Interop.Excel.Workbook)

            ' An empty map means nothing to flush for any workbook.
            If Not AddInGlobal.AddInEnabled(wb) OrElse UpdatedIDs.Count = 0 Then Exit Sub

            Dim updatedIDDict As IDictionary(Of String, ISet(Of Integer)) = Nothing
            If UpdatedIDs.TryGetValue(wb.Name, updatedIDDict) Then

                ' Only tables currently found in the workbook are flushed. Entries whose table no
                ' longer resolves stay in memory.
                For Each sd In DbListObjects.GetListObjects(wb)

                    Dim listName = GetListName(sd)

                    Dim updatedValues As ISet(Of Integer) = Nothing
                    If updatedIDDict.TryGetValue(listName, updatedValues) Then
                        ' The whole set is written as an array under the list name. GetUpdatedIDs
                        ' reads it back from the first column.
                        WorkbookAsDB.SaveArray(wb, "SaveToDB_UpdatedID", listName, updatedValues.ToArray)
                        updatedIDDict.Remove(listName)
                    End If

                Next

            End If

        End Sub

#End Region

#Region " Update Cache "

        ''' <summary>
        ''' Updates cached values according to live changes
        ''' </summary>
        ''' <param name="lo"></param>
        ''' <param name="target"></param>
        ''' <remarks></remarks>
        Friend Shared Sub Update(ByVal lo As Microsoft.Office.Interop.Excel.ListObject, ByVal target As Microsoft.Office.Interop.Excel.Range)

            'check the changed cells that intersect with the listobject's range
            Dim tgtLoRange = lo.Range

            ' Only cells inside the table matter. An edit outside it returns Nothing and is
            ' ignored.
            Dim intrsctRange = lo.Application.Intersect(target, tgtLoRange)

            If intrsctRange Is Nothing Then Exit Sub 'if the target is not within the list object

            Dim sourceSheet = DirectCast(lo.Parent, Microsoft.Office.Interop.Excel.Worksheet)

            Dim wb = DirectCast(sourceSheet.Parent, Microsoft.Office.Interop.Excel.Workbook)

            ' The key is built from the DbListObject wrapper, so it matches the one used by
            ' Reload.
            Dim listName = GetListName(DbListObjects.GetDbListObject(lo))

            'collect changed rows
            Dim updatedRowIDs = GetUpdatedIDs(wb, listName)

            ' Nothing means the table has no snapshot, so edits to non-editable tables are not
            ' tracked.
            If updatedRowIDs Is Nothing Then Exit Sub

            ' The table's first column holds the row numbers, and the header row is excluded
            ' through tgtLoRow.
            Dim tgtLoColumn = tgtLoRange.Column
            Dim tgtLoRow = tgtLoRange.Row

            Dim cell As Microsoft.Office.Interop.Excel.Range
            For Each cell In intrsctRange.Cells
                Dim ID = cell.Row
                If ID > tgtLoRow Then
                    ' Every cell in an edited row resolves to the same row number, and the set
                    ' keeps it once.
                    Dim oRowNumValue As Object = DirectCast(sourceSheet.Cells(ID, tgtLoColumn), Microsoft.Office.Interop.Excel.Range).Value
                    If oRowNumValue IsNot Nothing Then
                        Try
                            ' A blank row-number cell, as on a newly added row, is skipped. Such
                            ' rows are found as inserts at save time instead.
                            updatedRowIDs.Add(CInt(oRowNumValue))

                        Catch ex As InvalidCastException
                            ' A non-numeric row number raises the warning for that cell, while the
                            ' other cells are still processed.
                            MsgBox(LocalizationManager.GetString("_RowNumber column should contain numbers only!"), MsgBoxStyle.Exclamation)

                        End Try
                    End If

                End If
            Next

        End Sub
#End Region

#Region " Get saveable row info "

        ''' <summary>
        ''' Reports whether the table has any snapshot or tracked edits, without loading them into
        ''' memory.
        ''' </summary>
        Friend Shared Function HasData(ByVal sd As DbListObject) As Boolean

            Dim wb = sd.Workbook

            If Not AddInGlobal.AddInEnabled(wb) OrElse
               Not AddInGlobal.WorksheetExists(wb, "SaveToDB_LoadedID") OrElse
               Not AddInGlobal.WorksheetExists(wb, "SaveToDB_UpdatedID") Then Return False

            Dim listName = GetListName(sd)

            Dim updatedIDDict As IDictionary(Of String, ISet(Of Integer)) = Nothing
            If UpdatedIDs.TryGetValue(wb.Name, updatedIDDict) AndAlso
               updatedIDDict.ContainsKey(listName) Then Return True

            If WorkbookAsDB.HasData(wb, "SaveToDB_LoadedID", listName) Then Return True

            Return False
        End Function

        ''' <summary>
        ''' Cheapest checks come first: tracked row numbers in memory, then persisted updated IDs,
        ''' then a row-count comparison with the snapshot. Recalculated formula values are not
        ''' checked here.
        ''' </summary>
        Friend Shared Function HasChanges(ByVal sd As DbListObject) As Boolean

            If Not sd.IsEditable Then Return False

            Dim wb = sd.Workbook
            Dim listName = GetListName(sd)

            'assume that if anything set in updated IDs there are changes
            Dim updatedIDDict As IDictionary(Of String, ISet(Of Integer)) = Nothing
            Dim updatedRowIDs As ISet(Of Integer) = Nothing
            If UpdatedIDs.TryGetValue(wb.Name, updatedIDDict) AndAlso
                updatedIDDict.TryGetValue(listName, updatedRowIDs) AndAlso
                updatedRowIDs.Count > 0 Then Return True

            If WorkbookAsDB.HasData(wb, "SaveToDB_UpdatedID", listName) Then Return True

            ' A snapshot with only its header row means there were no loaded rows to compare.
            Dim sourceDbRange = WorkbookAsDB.LoadRange(wb, "SaveToDB_LoadedID", listName)

            If sourceDbRange Is Nothing OrElse
               sourceDbRange.Rows.Count <= 1 Then Return False

            Dim lo = sd.ListObject

            'in case of inserted or deleted rows
            Try
                ' The snapshot includes its header, so 10 loaded rows give 11 snapshot rows. A
                ' table now holding 9 rows gives 9 + 1 <> 11, which means rows were inserted or
                ' deleted.
                If lo.ListRows.Count + 1 <> sourceDbRange.Rows.Count Then Return True

            Catch ex As System.Runtime.InteropServices.COMException
                ' A COM failure while counting rows is treated as no change.
                Return False
            End Try

            Return False
        End Function

#End Region

#Region " Query preparation "

        ''' <summary>
        ''' Maps header text to column number, ignoring case under the current culture. A repeated
        ''' header keeps its rightmost column.
        ''' </summary>
        Friend Shared Function GetFieldColumns(ByVal sd As DbListObject,
                                              ByVal headerRange As Microsoft.Office.Interop.Excel.Range) As IDictionary(Of String, Integer)

            'collect column numbers to a dictionary field-name - column-number
            Dim dict As New Dictionary(Of String, Integer)(StringComparer.CurrentCultureIgnoreCase)
            ' Only the last row of the range is read, so a multi-row header range uses its bottom
            ' row as the names.
            Dim tgtValue = RangeExtensions.GetRangeValueArray(headerRange)

            'get translations from sd.HeaderTranslations
            Dim translations As IDictionary(Of String, String)

            ' A missing wrapper means no translations, and plain header names are used.
            If sd Is Nothing Then
                translations = New Dictionary(Of String, String)
            Else
                translations = sd.HeaderTranslations
            End If

            Dim translation As String = Nothing

            For c = tgtValue.GetLowerBound(1) To tgtValue.GetUpperBound(1)
                Dim headerValue = CStr(tgtValue(tgtValue.GetUpperBound(0), c))

                'store as named value
                dict(headerValue) = c

                'store as translation
                If translations.TryGetValue(headerValue, translation) Then
                    ' A translated header is reachable under both names. For example, header "Nom"
                    ' translated to "Name" in column 3 maps both keys to 3.
                    If Not String.IsNullOrEmpty(translation) AndAlso headerValue <> translation Then
                        dict(translation) = c
                    End If
                End If

            Next

            Return dict
        End Function

        ''' <summary>
        ''' Sets DoNotSave on the passed DbFieldInfo objects themselves, so the flags stay on those
        ''' objects after the call. Column names match handler names only by exact case.
        ''' </summary>
        Private Shared Sub UpdateTargetTableFields(ByVal sd As DbListObject, ByVal fields As IList(Of DbFieldInfo))

            'IF DoNotSave HANDLERS EXIST, WORK THEM OUT
            If sd.HasHandlersOfDoNotSave Then

                'Collect DoNotSave columns
                Dim toSkip As ISet(Of String)
                toSkip = New HashSet(Of String)

                For Each handler In sd.Handlers
                    If handler.EventType = DbHandlerInfo.DbEventType.DoNotSave AndAlso
                        Not String.IsNullOrEmpty(handler.ColumnName) Then
                        toSkip.Add(handler.ColumnName)
                    End If
                Next

                'Update DoNotSave columns:

                For Each field In fields
                    If toSkip.Contains(field.Name) Then
                        field.DoNotSave = True
                    End If
                Next
            End If

        End Sub

        ''' <summary>
        ''' Chooses the builder from the configuration. Without an insert procedure it builds a
        ''' table writer (OData or SQL). If all three procedures name the same table, it writes to
        ''' that table. Otherwise it builds a per-procedure builder. When OData metadata is missing
        ''' or the insert type is empty, queryBuilder is left unchanged.
        ''' </summary>
        Private Shared Sub GetQueryBuilder(ByVal sd As DbListObject,
                                           ByVal fieldColumns As IDictionary(Of String, Integer),
                                           ByVal loadedFieldColumns As IDictionary(Of String, Integer),
                                           ByVal contextValues As IDictionary(Of String, Object),
                                           ByVal isPreview As Boolean,
                                           ByRef queryBuilder As IDbQueryBuilder)

            Dim server = sd.Connection.Provider.Server

            ' With no insert procedure, rows are written straight to the source object.
            If String.IsNullOrEmpty(sd.InsertProcedure) Then
                If server.IsOData Then
                    Dim meta As Object = ODataLoader.GetMetadata(sd.Connection.ServiceUrl)
                    If meta IsNot Nothing Then
                        Dim batchMode = ODataLoader.BatchMode(sd.Connection.ServiceUrl)

                        ' The metadata type decides the protocol version. An IEdmModel from
                        ' Microsoft.Data.Edm selects the V3 builder, and anything else is cast to
                        ' the Microsoft.OData.Edm model for V4.
                        If TypeOf meta Is Microsoft.Data.Edm.IEdmModel Then
                            queryBuilder = New ODataQueryBuilderTableV3(DirectCast(meta, Microsoft.Data.Edm.IEdmModel),
                        sd.Connection.ServiceUrl, sd.ObjectSchema, sd.ObjectName, sd.Fields, fieldColumns, loadedFieldColumns, isPreview, batchMode
                        )
                        Else
                            queryBuilder = New ODataQueryBuilderTableV4(DirectCast(meta, Microsoft.OData.Edm.IEdmModel),
                        sd.Connection.ServiceUrl, sd.ObjectSchema, sd.ObjectName, sd.Fields, fieldColumns, loadedFieldColumns, isPreview, batchMode
                        )
                        End If
                    End If
                Else
                    queryBuilder = New DbQueryBuilderTable(server,
                        sd.QueryObject, sd.Fields, fieldColumns, loadedFieldColumns, contextValues, False)
                End If
            ElseIf Not sd.InsertProcedureType.IsEmpty Then

                ' All three procedure names must equal each other, compared ignoring case, and the
                ' insert type must be a table. The table then receives the writes, with handler
                ' DoNotSave columns excluded.
                If String.Equals(sd.InsertProcedure, sd.UpdateProcedure, StringComparison.OrdinalIgnoreCase) AndAlso
                    String.Equals(sd.InsertProcedure, sd.DeleteProcedure, StringComparison.OrdinalIgnoreCase) AndAlso
                    sd.InsertProcedureType.IsDbTable Then

                    'same table update procedure
                    Dim updateObj = sd.GetInsertObject
                    UpdateTargetTableFields(sd, updateObj.Fields)

                    queryBuilder = New DbQueryBuilderTable(server,
                        updateObj.QueryObject, updateObj.Fields, fieldColumns, loadedFieldColumns, contextValues, False)
                    Exit Sub
                End If

                'un-space fieldColumns' keys if not contained
                For Each c In fieldColumns.Keys.ToArray
                    ' Adds a space-free alias for each header so parameter names without spaces
                    ' can bind. For example, "Order Date" also becomes "OrderDate", unless that
                    ' key already exists.
                    Dim cTrimmed = c.Replace(" ", "")
                    If Not String.Equals(cTrimmed, c, StringComparison.Ordinal) AndAlso Not fieldColumns.ContainsKey(cTrimmed) Then
                        fieldColumns(cTrimmed) = fieldColumns(c)
                    End If
                Next

                'un-space loadedFieldColumns' keys if not contained
                For Each c In loadedFieldColumns.Keys.ToArray
                    Dim cTrimmed = c.Replace(" ", "")
                    If Not String.Equals(cTrimmed, c, StringComparison.Ordinal) AndAlso Not loadedFieldColumns.ContainsKey(cTrimmed) Then
                        loadedFieldColumns(cTrimmed) = loadedFieldColumns(c)
                    End If
                Next

                Dim qbInsert = GetQueryBuilderProcedure(sd.GetInsertObject, fieldColumns, contextValues)

                Dim qbUpdate = GetQueryBuilderProcedure(sd.GetUpdateObject, fieldColumns, contextValues)

                ' Delete binds to the snapshot columns because deleted rows exist only there.
                ' Insert and update bind to the current table columns.
                Dim qbDelete = GetQueryBuilderProcedure(sd.GetDeleteObject, loadedFieldColumns, contextValues)

                queryBuilder = New DbQueryBuilderProcedures(server, qbInsert, qbUpdate, qbDelete)

            End If

        End Sub

        ''' <summary>
        ''' Code objects get a builder around their SQL text, and routines get one built from their
        ''' parameters and the provider's execute format for the type.
        ''' </summary>
        Private Shared Function GetQueryBuilderProcedure(ByVal sd As DbConnectedObjectInfo,
                                                         ByVal fieldColumns As IDictionary(Of String, Integer),
                                                         ByVal contextValues As IDictionary(Of String, Object)) As IDbQueryBuilderTableProcedure
            Dim qbProcedure As IDbQueryBuilderTableProcedure

            If sd.ObjectType.IsDbCode Then
                qbProcedure = New DbQueryBuilderTableSqlCode(
                        sd.Connection.Provider.Server,
                        sd.ObjectCode,
                        fieldColumns,
                        contextValues
                    )
            Else
                qbProcedure = New DbQueryBuilderTableProcedure(
                        sd.Connection.Provider.Server,
                        sd.Connection.Provider.ExecuteFormat(sd.ObjectType.TypeName),
                        sd.QueryObject, sd.ObjectType.TypeName, sd.Parameters,
                        fieldColumns,
                        contextValues
                    )
            End If

            Return qbProcedure
        End Function

#End Region

#Region " Save changes "

        ''' <summary>
        ''' Returns the live in-memory set for a table. On first use it is created and seeded from
        ''' the SaveToDB_UpdatedID sheet. It returns Nothing, without creating a set, when the table
        ''' has no snapshot.
        ''' </summary>
        Private Shared Function GetUpdatedIDs(ByVal wb As Microsoft.Office.Interop.Excel.Workbook, ByVal listName As String) As ISet(Of Integer)

            Dim updatedIDDict As IDictionary(Of String, ISet(Of Integer)) = Nothing
            Dim updatedRowIDs As ISet(Of Integer) = Nothing

            ' The workbook-level dictionary is created on first use, even when Nothing is returned
            ' below.
            If Not UpdatedIDs.TryGetValue(wb.Name, updatedIDDict) Then
                updatedIDDict = New Dictionary(Of String, ISet(Of Integer))
                UpdatedIDs.Add(wb.Name, updatedIDDict)
            End If

            If Not updatedIDDict.TryGetValue(listName, updatedRowIDs) Then
                If Not WorkbookAsDB.HasData(wb, "SaveToDB_LoadedID", listName) Then Return Nothing

                updatedRowIDs = New HashSet(Of Integer)

                Dim localRange = WorkbookAsDB.LoadRange(wb, "SaveToDB_UpdatedID", listName)

                If localRange IsNot Nothing Then
                    ' A single stored value comes back as a scalar rather than a 2-D array, so it
                    ' is handled separately.
                    If localRange.Cells.Count = 1 Then
                        updatedRowIDs.Add(CInt(localRange.Value))
                    Else
                        Dim values(,) As Object = DirectCast(localRange.Value, Object(,))
                        ' The stored list has no header, so reading starts at array row 1 and
                        ' takes the first column.
                        For i = 1 To values.GetUpperBound(0)
                            updatedRowIDs.Add(CInt(values(i, 1)))
                        Next
                    End If
                End If

                ' The set is cached, so later edits from Update go into this same instance.
                updatedIDDict.Add(listName, updatedRowIDs)
            End If

            Return updatedRowIDs
        End Function

        ''' <summary>
        ''' Sorts the snapshot ascending by its first column, the row numbers. BuildCommands relies
        ''' on this order to locate a row number by its position.
        ''' </summary>
        Private Shared Sub SortLoadedRange(ByVal loadedRange As Microsoft.Office.Interop.Excel.Range)

            'sort DBTable on its A:A column
            Dim app = loadedRange.Application
            ' Screen updating and events are turned off only if they were on, and the Finally
            ' block restores only what was changed here.
            Dim updateScreen = app.ScreenUpdating
            If updateScreen Then app.ScreenUpdatingLogged("SortLoadedRange", False)
            Dim evEnabled = app.EnableEvents
            If evEnabled Then app.EnableEvents = False
            Try
                loadedRange.Worksheet.Sort.SortFields.Clear()
                loadedRange.Worksheet.Sort.SortFields.Add(DirectCast(loadedRange.Columns(1), Microsoft.Office.Interop.Excel.Range), Microsoft.Office.Interop.Excel.XlSortOn.xlSortOnValues, Microsoft.Office.Interop.Excel.XlSortOrder.xlAscending, Nothing, Nothing)
                With loadedRange.Worksheet.Sort
                    .SetRange(loadedRange)
                    .Header = Microsoft.Office.Interop.Excel.XlYesNoGuess.xlYes
                    .MatchCase = False
                    .Orientation = Microsoft.Office.Interop.Excel.XlSortOrientation.xlSortColumns
                    .SortMethod = Microsoft.Office.Interop.Excel.XlSortMethod.xlPinYin
                    .Apply()
                End With
            Finally
                If evEnabled Then app.EnableEvents = evEnabled
                If updateScreen Then app.ScreenUpdatingLogged("SortLoadedRange", updateScreen)
            End Try
        End Sub

        ''' <summary>
        ''' Compares a table value with a snapshot value after normalising types. For example,
        ''' Double 1.5 equals String "1.5", parsed with the invariant culture. A DateTime equals a
        ''' Double when its OLE Automation date is that number. Cast or parse failures return False.
        ''' </summary>
        Private Shared Function IsValueEqual(ByVal val1 As Object, ByVal val2 As Object) As Boolean
            Try
                If val1 Is Nothing AndAlso val2 Is Nothing Then Return True
                If val1 Is Nothing OrElse val2 Is Nothing Then Return False
                Dim typeName1 As String = val1.GetType.ToString
                Dim typeName2 As String = val2.GetType.ToString
                ' Types are converted only when they differ, and only the DateTime, Double and
                ' String pairings are handled. Other pairs are compared as they are.
                If typeName1 <> typeName2 Then
                    Select Case typeName1
                        Case "System.DateTime"
                            Select Case typeName2
                                Case "System.Double"
                                    val1 = CDate(val1).ToOADate
                                Case "System.String"
                                    ' Date strings are parsed with the Excel culture, while number
                                    ' strings always use the invariant culture, so "1,5" fails to
                                    ' parse and counts as unequal.
                                    val2 = DateTime.Parse(CStr(val2), AddInGlobal.ExcelCultureInfo)
                                Case "System.Boolean"
                                    Return False
                                Case Else
                                    'keep as is
                            End Select
                        Case "System.Double"
                            Select Case typeName2
                                Case "System.DateTime"
                                    val2 = CDate(val2).ToOADate
                                Case "System.String"
                                    val2 = Double.Parse(CStr(val2), Globalization.CultureInfo.InvariantCulture)
                                Case "System.Boolean"
                                    val2 = If(CBool(val2), 1, 0)
                                Case Else
                                    'keep as is
                            End Select
                        Case "System.String"
                            Select Case typeName2
                                Case "System.DateTime"
                                    val1 = DateTime.Parse(CStr(val1), AddInGlobal.ExcelCultureInfo)
                                Case "System.Double"
                                    val1 = Double.Parse(CStr(val1), Globalization.CultureInfo.InvariantCulture)
                                Case "System.Boolean"
                                    val1 = Boolean.Parse(CStr(val1))
                                Case Else
                                    'keep as is
                            End Select
                        Case Else
                            'keep as is
                    End Select
                End If
                ' Object.Equals needs equal runtime types. Values of different types that were not
                ' converted above compare as unequal.
                Return Object.Equals(val1, val2)
            Catch ex As InvalidCastException
            Catch fex As FormatException
            End Try

            Return False
        End Function

        ''' <summary>
        ''' Used to skip blank rows that carry no row number, so empty table rows never become
        ''' inserts.
        ''' </summary>
        Private Shared Function HasValues(ByRef arr(,) As Object, ByVal row As Integer) As Boolean

            'returns true if the row contains any value
            For c = 1 To arr.GetUpperBound(1)
                If arr(row, c) IsNot Nothing Then
                    Return True
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' Pairs table columns with snapshot columns for fields whose first table data row holds a
        ''' formula. For example, loaded "Total" in column 3 and table "Total" in column 5 with a
        ''' formula gives {5: 3}.
        ''' </summary>
        Private Shared Function GetFormulaColumnsBinding(ByVal dbRange As Microsoft.Office.Interop.Excel.Range,
                                                         ByVal fieldColumns As IDictionary(Of String, Integer),
                                                         ByVal loadedFieldColumns As IDictionary(Of String, Integer)) As IDictionary(Of Integer, Integer)

            Dim dict As New Dictionary(Of Integer, Integer)
            Dim column1 As Integer

            For Each col In loadedFieldColumns
                ' dbRange is the whole table range, so row 2 is its first data row.
                If fieldColumns.TryGetValue(col.Key, column1) AndAlso
                    Left(CStr(DirectCast(dbRange.Cells(2, column1), Microsoft.Office.Interop.Excel.Range).FormulaR1C1), 1) = "=" Then
                    'table field is in the loaded fields
                    dict.Add(column1, col.Value)
                End If
            Next

            Return dict
        End Function

        Friend Shared Function GetSaveChangeQueryBuilderMerge(ByVal sd As DbListObject,
                                                              ByVal contextValues As IDictionary(Of String, Object),
                                                              ByVal isPreview As Boolean) As IDbQueryBuilder

            Dim insertObject = sd.GetMergeObject

            ' No merge object means there is nothing to save, and callers treat Nothing as no
            ' changes.
            If insertObject Is Nothing Then Return Nothing

            Return GetSaveChangeQueryBuilderMerge(sd, contextValues, isPreview, insertObject)
        End Function

        ''' <summary>
        ''' Merge mode sends every data row as an insert, and the target decides whether rows are
        ''' new or existing. No snapshot or edit tracking is involved.
        ''' </summary>
        Friend Shared Function GetSaveChangeQueryBuilderMerge(ByVal sd As DbListObject,
                                                              ByVal contextValues As IDictionary(Of String, Object),
                                                              ByVal isPreview As Boolean,
                                                              ByVal insertObject As DbConnectedObjectInfo) As IDbQueryBuilder

            Dim lo = sd.ListObject

            'get all data from the list object
            Dim tgtArray = DirectCast(lo.HeaderRowAndDataBodyRange.Value, Object(,))

            ' The same un-spaced alias rule as in GetQueryBuilder applies here, so parameters
            ' without spaces bind to spaced headers.
            Dim primaryColumns = GetFieldColumns(sd, lo.HeaderRowRange)

            Dim ignoreLegacyParams = False

            'un-space fieldColumns' keys if not contained
            For Each c In primaryColumns.Keys.ToArray
                Dim cTrimmed = c.Replace(" ", "")
                If Not String.Equals(cTrimmed, c, StringComparison.Ordinal) AndAlso Not primaryColumns.ContainsKey(cTrimmed) Then
                    primaryColumns(cTrimmed) = primaryColumns(c)
                End If
            Next

            Dim builder As IDbQueryBuilder

            Dim dbServer = insertObject.Connection.Provider.Server

            If insertObject.ObjectType.IsDbTable Then

                'update DoNotSave columns
                UpdateTargetTableFields(sd, insertObject.Fields)

                ' The row count passed is the number of data rows. For example, an 11-row array
                ' including the header gives 10.
                builder = New DbQueryBuilderTableMerge(
                    dbServer,
                    insertObject.QueryObject,
                    insertObject.Fields,
                    primaryColumns,
                    contextValues,
                    ignoreLegacyParams,
                    AppReg.DbRegistry.GenerateSingleLineSQL,
                    tgtArray.GetUpperBound(0) - 1,
                    False
                    )

            ElseIf insertObject.ObjectType.IsDbRoutine Then
                Dim qbProcedure = New DbQueryBuilderTableProcedure(
                    dbServer,
                    insertObject.Connection.Provider.ExecuteFormat(insertObject.ObjectType.TypeName),
                    insertObject.QueryObject,
                    insertObject.ObjectType.TypeName,
                    insertObject.Parameters,
                    primaryColumns,
                    contextValues
                    )

                builder = New DbQueryBuilderProcedures(
                    dbServer,
                    qbProcedure,
                    Nothing,
                    Nothing
                )

            ElseIf insertObject.ObjectType.IsDbCode Then

                Dim qbCode = New DbQueryBuilderTableSqlCode(
                    dbServer,
                    insertObject.ObjectCode,
                    primaryColumns,
                    contextValues
                )

                builder = New DbQueryBuilderProcedures(
                    dbServer,
                    qbCode,
                    Nothing,
                    Nothing
                )

            Else
                Return Nothing 'should not try to save unknown objects

            End If

            ' Starts at 2 because row 1 of the array is the header.
            For i = 2 To tgtArray.GetUpperBound(0)

                builder.InsertQuery(tgtArray, i)

            Next


            Return builder
        End Function

        ''' <summary>
        ''' Builds the save commands by comparing the current table with the sorted snapshot, using
        ''' the tracked edited rows and formula-column bindings. It returns Nothing when there is no
        ''' snapshot, no builder, or only the row-number column was saved.
        ''' </summary>
        Private Shared Function GetSaveChangeQueryBuilder(ByVal sd As DbListObject,
                                                          ByVal contextValues As IDictionary(Of String, System.Object),
                                                          ByVal byMerge As Boolean,
                                                          ByVal isPreview As Boolean) As IDbQueryBuilder

            If sd.IsSavedByMerge OrElse byMerge Then
                Return GetSaveChangeQueryBuilderMerge(sd, contextValues, isPreview)
            End If

            Dim wb = DirectCast(sd.Worksheet.Parent, Microsoft.Office.Interop.Excel.Workbook)
            Dim listName = GetListName(sd)

            Dim loadedRange = WorkbookAsDB.LoadRange(wb, "SaveToDB_LoadedID", listName)

            If loadedRange Is Nothing Then Return Nothing

            ' A single column means only row numbers were stored, so there is nothing to compare.
            If loadedRange.Columns.Count = 1 Then Return Nothing 'there is no data but only a rowcount column


            'sort DBTable on its A:A column
            SortLoadedRange(loadedRange)


            'get all new data from the (possibly extended) list object
            Dim lo = sd.ListObject
            ' The array covers any rows added since loading, because it is read from the current
            ' range.
            Dim tgtRange = lo.HeaderRowAndDataBodyRange

            Dim tgtArray(,) As Object
            Try
                tgtArray = DirectCast(tgtRange.Value, Object(,))

            Catch ex As System.Runtime.InteropServices.COMException
                ' On a COM error, Value2 is tried. It returns dates and currency as plain numbers.
                tgtArray = DirectCast(tgtRange.Value2, Object(,))

            End Try

            Dim sourceArray = DirectCast(loadedRange.Value, Object(,))

            Dim primaryColumns = GetFieldColumns(sd, lo.HeaderRowRange)

            ' The snapshot's own header row gives its column positions, which differ from the
            ' table's since only some columns were stored.
            Dim loadedFieldColumns = GetFieldColumns(sd, DirectCast(loadedRange.Rows(1), Microsoft.Office.Interop.Excel.Range))

            Dim builder As IDbQueryBuilder = Nothing

            Try
                ' Building an OData builder fetches metadata, so network errors are shown to the
                ' user and the save produces nothing.
                GetQueryBuilder(sd, primaryColumns, loadedFieldColumns, contextValues, isPreview, builder)

            Catch webex As System.Net.WebException
                If webex.InnerException Is Nothing Then
                    MsgBox(webex.Message, MsgBoxStyle.Exclamation, LocalizationManager.GetString("SaveToDB Save Changes"))
                Else
                    MsgBox(webex.Message & ":" & vbCrLf & webex.InnerException.Message, MsgBoxStyle.Exclamation, LocalizationManager.GetString("SaveToDB Save Changes"))
                End If

                Return Nothing

            End Try

            If builder Is Nothing Then Return Nothing

            Dim converter = New dbValidationValueConverter(sd)

            Dim updatedRowIDs As ISet(Of Integer) = Nothing
            Dim formulaColumnsBinding As IDictionary(Of Integer, Integer) = Nothing

            ' Edited IDs and formula bindings are needed only when both arrays have data rows.
            ' Otherwise BuildCommands takes its insert-all or delete-all path and leaves both
            ' Nothing.
            If sourceArray.GetUpperBound(0) <> 1 AndAlso
                tgtArray.GetUpperBound(0) <> 1 Then

                updatedRowIDs = GetUpdatedIDs(wb, listName)

                formulaColumnsBinding = GetFormulaColumnsBinding(lo.Range, primaryColumns, loadedFieldColumns)
            End If

            BuildCommands(builder, converter, tgtArray, sourceArray,
                          updatedRowIDs, primaryColumns, loadedFieldColumns, formulaColumnsBinding)

            Return builder
        End Function

        ''' <summary>
        ''' Produces insert, update and delete calls by matching row numbers in column 1 of both
        ''' arrays, where row 1 of each array is the header. The snapshot must already be sorted by
        ''' row number.
        ''' </summary>
        Private Shared Sub BuildCommands(ByVal queryBuilder As IDbQueryBuilder,
                                         ByVal valueConverter As dbValidationValueConverter,
                                         ByVal tableArray(,) As Object,
                                         ByVal loadedArray(,) As Object,
                                         ByVal updatedRowIDs As ISet(Of Integer),
                                         ByVal fieldColumns As IDictionary(Of String, Integer),
                                         ByVal loadedFieldColumns As IDictionary(Of String, Integer),
                                         ByVal formulaColumnsBinding As IDictionary(Of Integer, Integer)
                                        )

            'insert all
            If loadedArray.GetUpperBound(0) = 1 Then
                ' An empty snapshot means every table row is new.
                For i = 2 To tableArray.GetUpperBound(0)
                    valueConverter.UpdateDataValues(tableArray, i)
                    queryBuilder.InsertQuery(tableArray, i)
                Next
                Exit Sub
            End If

            'delete all
            If tableArray.GetUpperBound(0) = 1 Then
                ' An empty table means every snapshot row was removed.
                For i = 2 To loadedArray.GetUpperBound(0)
                    queryBuilder.DeleteQuery(loadedArray, i)
                Next
                Exit Sub
            End If

            ' Maps a row number to its position in the table array, so that snapshot rows can find
            ' their table row in the passes below.
            Dim tableRownumToLoadedMap = New Dictionary(Of Integer, Integer)

            Dim keysUpdated = New HashSet(Of Integer)

            For i = 2 To tableArray.GetUpperBound(0)
                ' Rows without a row number were added after loading and become inserts if they
                ' hold any value.
                Dim tableRowKey = tableArray(i, 1)
                If tableRowKey Is Nothing Then
                    'do insert only if there is any values at all
                    If HasValues(tableArray, i) Then
                        valueConverter.UpdateDataValues(tableArray, i)
                        queryBuilder.InsertQuery(tableArray, i)
                    End If
                    Continue For
                End If

                Dim rowKey As Integer
                ' A row number that is not an integer is treated as a new row.
                Try
                    rowKey = CInt(tableRowKey)
                Catch ex As InvalidCastException
                    valueConverter.UpdateDataValues(tableArray, i)
                    queryBuilder.InsertQuery(tableArray, i)
                    Continue For
                End Try
                tableRownumToLoadedMap(rowKey) = i

                If updatedRowIDs IsNot Nothing AndAlso
                    updatedRowIDs.Contains(rowKey) Then

                    ' The sorted snapshot is expected to hold row number k at array row k + 2. For
                    ' example, key 3 maps to row 5. If the snapshot array ends at row 4, the
                    ' edited row is inserted instead of updated.
                    If (rowKey + 2) > loadedArray.GetUpperBound(0) Then
                        valueConverter.UpdateDataValues(tableArray, i)
                        queryBuilder.InsertQuery(tableArray, i)
                    Else
                        ' Rows updated here are recorded so the formula pass below does not update
                        ' them twice.
                        keysUpdated.Add(rowKey)
                        valueConverter.UpdateDataValues(tableArray, i)
                        queryBuilder.UpdateQuery(tableArray, i, loadedArray, rowKey + 2)
                    End If

                End If

            Next

            ' After this loop rowNumColumn is non-zero only when the snapshot has a rownum or
            ' rownum2 column that the table lacks. For example, a snapshot with rownum but no
            ' table column "rownum" keeps its index, while having it in both resets it to 0.
            Dim rowNumColumn As Integer

            For Each findRowNum In {"rownum", "rownum2"}

                If loadedFieldColumns.TryGetValue(findRowNum, rowNumColumn) Then
                    If Not fieldColumns.ContainsKey(findRowNum) Then
                        Exit For
                    End If
                    rowNumColumn = 0
                End If
            Next

            ' With neither formula columns nor a row-number column there is nothing to recompare,
            ' so only deletions remain.
            If formulaColumnsBinding.Count = 0 AndAlso
                rowNumColumn = 0 Then

                'we do not need to compare where there are no formula columns
                For j = 2 To loadedArray.GetUpperBound(0)
                    If Not tableRownumToLoadedMap.ContainsKey(CInt(loadedArray(j, 1))) Then
                        queryBuilder.DeleteQuery(loadedArray, j)
                    End If
                Next

                Exit Sub
            End If

            ' Full pass: each snapshot row is either deleted, skipped if already updated, or
            ' checked for a changed position or recalculated formula values.
            For j = 2 To loadedArray.GetUpperBound(0)
                Dim loadedKey = CInt(loadedArray(j, 1))

                Dim i As Integer

                If Not tableRownumToLoadedMap.TryGetValue(loadedKey, i) Then
                    'if the key is removed then delete from database
                    queryBuilder.DeleteQuery(loadedArray, j)
                ElseIf Not keysUpdated.Contains(loadedKey) Then
                    'compare the row number and the formula fields
                    Dim hasChange = False

                    'check if rownumber is the same as listrow number
                    If rowNumColumn > 0 Then
                        ' A moved row is detected when its stored row number differs from its
                        ' current position. For example, a stored value 4 for a row now at array
                        ' row 3 gives 4 <> 2, which is a change.
                        Dim loadRownumNumber = loadedArray(j, rowNumColumn)
                        If loadRownumNumber IsNot Nothing AndAlso
                                    IsNumeric(loadRownumNumber) AndAlso
                                    CInt(loadRownumNumber) <> (i - 1) Then
                            hasChange = True
                        End If
                    End If

                    ' Formula columns are compared only when the position check found nothing, and
                    ' the first difference ends the comparison.
                    If Not hasChange Then
                        For Each bind In formulaColumnsBinding
                            If Not IsValueEqual(tableArray(i, bind.Key), loadedArray(j, bind.Value)) Then
                                hasChange = True
                                Exit For
                            End If
                        Next
                    End If

                    If hasChange Then
                        queryBuilder.UpdateQuery(tableArray, i, loadedArray, j)
                    End If
                End If
            Next

        End Sub

        ''' <summary>
        ''' Gets changed rows in a set
        ''' </summary>
        ''' <param name="sd"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function GetChangedRows(ByVal sd As DbListObject) As ISet(Of Integer)

            ' Returns the live set, so callers see and can change the same instance Update adds
            ' to. It is Nothing when no snapshot exists.
            Dim listName = GetListName(sd)
            Return GetUpdatedIDs(sd.Workbook, listName)

        End Function

        ''' <summary>
        ''' Saves changes.
        ''' </summary>
        ''' <param name="sd"></param>
        ''' <param name="contextValues"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function SaveChanges(ByVal sd As DbListObject,
                                           ByVal contextValues As IDictionary(Of String, System.Object), ByVal byMerge As Boolean) As Boolean

            ' False means this is a real save rather than a preview.
            Dim queryBuilder = GetSaveChangeQueryBuilder(sd, contextValues, byMerge, False)

            Dim isOData = False
            Dim odataSaved As Boolean = False


            ' With no builder or no commands the save counts as successful and nothing is sent.
            If queryBuilder Is Nothing OrElse
                Not queryBuilder.HasData Then

                'nothing to do
                Return True
            End If

            If TypeOf queryBuilder Is ODataQueryBuilderTableV3 Then
                isOData = True
                odataSaved = DirectCast(queryBuilder, ODataQueryBuilderTableV3).Execute
            ElseIf TypeOf queryBuilder Is ODataQueryBuilderTableV4 Then
                isOData = True
                odataSaved = DirectCast(queryBuilder, ODataQueryBuilderTableV4).Execute
            End If

            ' OData builders run their own requests, and a success returns immediately.
            If isOData AndAlso odataSaved Then Return True

            If isOData Then
                If Not ODataLoader.BatchMode(sd.Connection.ServiceUrl) Then
                    Return odataSaved
                Else
                    ' A failed OData batch is retried once with batch mode turned off. The
                    ' recursive call then takes the non-batch branch and returns its result.
                    ODataLoader.BatchMode(sd.Connection.ServiceUrl) = False
                    Return SaveChanges(sd, contextValues, byMerge)
                End If
            End If

            Dim sdConn As DbObjectConnection

            ' Merge saves run on the merge object's connection, and the other modes use the
            ' table's connection.
            If byMerge OrElse sd.IsSavedByMerge Then
                sdConn = sd.GetMergeObject.Connection
            Else
                sdConn = sd.Connection
            End If

            ' A builder that prepared separate commands runs them as a batch, and a failure is
            ' reported as False.
            If queryBuilder.BatchCommands IsNot Nothing Then
                'execute multiple commands as a batch
                If Not DbLoader.ExecuteBatchCommands(sdConn, queryBuilder.BatchCommands) Then Return False
            Else
                If sd.IsSavedByMerge OrElse byMerge Then
                    ' The merge path does not check the result of ExecuteNonQuery, so it reaches
                    ' Return True.
                    DbLoader.ExecuteNonQuery(sdConn, queryBuilder.Query, Nothing)
                Else
                    If Not DbCache.ExecuteNonQuery(sd.Worksheet, sdConn, queryBuilder.Query(), Nothing) Then
                        Return False
                    End If
                End If
            End If

            Return True
        End Function

        ''' <summary>
        ''' Preview variant that returns the generated SQL text without running it, or Nothing when
        ''' there is nothing to save.
        ''' </summary>
        Friend Shared Function GetSaveChangesSQL(ByVal sd As DbListObject,
                                                 ByVal contextValues As IDictionary(Of String, System.Object), ByVal byMerge As Boolean) As String

            Dim queryBuilder = GetSaveChangeQueryBuilder(sd, contextValues, byMerge, True)

            If queryBuilder IsNot Nothing AndAlso queryBuilder.HasData Then

                Return queryBuilder.Query

            End If

            Return Nothing
        End Function

#End Region

    End Class

End Namespace
