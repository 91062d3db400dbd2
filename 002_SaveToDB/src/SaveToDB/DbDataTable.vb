' Inserts database-backed Excel tables and pivot tables, refreshes them, and saves user edits back
' through the table objects. InsertListObject removes any table already at the target address and
' builds a new one, either from an in-memory array or from an Excel query. FinishInsertListObject
' then wraps the result in a DbListObject and restores formats, formulas, validation lists, named
' cells and translations in a fixed order. ReloadQuery picks one of four refresh paths: list
' object or pivot table, each with or without an Excel query; the non-query list path rebuilds the
' table through InsertListObject. Screen updating is switched off around each heavy operation and
' restored in Finally blocks. The shared ObjectsToReload queue lets parameter changes that arrive
' during a reload be handled by the outermost ReloadParameterQueries call.
Imports System
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Text
Imports Galtario.Core
Imports Galtario.Data
Imports Galtario.ExcelCore
Imports Microsoft.Office.Interop.Excel

Namespace SaveToDB
''' <summary>
''' Holds only shared members; the private constructor below means no instance is ever created.
''' </summary>
Friend NotInheritable Class DbDataTable

    Private Sub New()

    End Sub

    ''' <summary>
    ''' Names of tables waiting to be reloaded after a parameter change. A non-empty list means a
    ''' reload loop is already running; ReloadParameterQueries and the scroll check in
    ''' FinishInsertListObject both test this. Names are stored instead of objects because a reload
    ''' can replace the table, so each name is looked up again when its turn comes.
    ''' </summary>
    Private Shared ObjectsToReload As New List(Of String)

    ' Insert Listobject from Insert Table dialog
    Friend Shared Function InsertListObjectFromConnectDialog(ws As Worksheet, address As String, connectionInfo As DbConnectedObjectInfo) As DbListObject
        ' Context values come from the sheet's named cells. The command text is reset before they
        ' are merged, so the query is rebuilt from the object definition plus the current sheet
        ' context.
        Dim arguments As IDictionary(Of String, Object) = DbNamedCells.GetContextValues(ws)
        connectionInfo.ResetCommandText()
        connectionInfo.MergeCommandValues(arguments)
        Return InsertListObject(ws, address, connectionInfo)
    End Function

    ' ReSharper disable once MemberCanBePrivate.Global
    Friend Shared Function InsertListObject(ws As Worksheet, address As String, connectionInfo As DbConnectedObjectInfo) As DbListObject
        Dim message As String = Nothing
        ' Calls the full overload with forceReloadDetails False and no explicit name. Any message
        ' is shown only when the application displays alerts.
        Dim result As DbListObject = InsertListObject(ws, address, connectionInfo, False, Nothing, message)
        If Not String.IsNullOrEmpty(message) AndAlso ws.Application.DisplayAlerts Then
            MsgBox(message, MsgBoxStyle.Exclamation, "SaveToDB InsertListObject")
        End If
        Return result
    End Function

    Friend Shared Function InsertListObjectFromQueryList(sd As DbListObject, ByVal objectInfo As DbObjectInfo, ByRef message As String) As Boolean
        ' A fresh connection info is built from the existing table's connection string, query list
        ' and lock flag, then filled with the chosen object and the sheet's context values. The
        ' new object later replaces sd at the same top-left cell.
        Dim arguments As IDictionary(Of String, Object) = DbNamedCells.GetContextValues(sd.Worksheet)
        Dim connectionInfo As New DbConnectedObjectInfo(sd.DbWorkbook)
        With connectionInfo
            .Connection.ExcelConnectionString = sd.Connection.ExcelConnectionString
            .CopyFromObjectInfo(objectInfo)
            .QueryList = sd.QueryList
            .QueryLocked = sd.QueryLocked
            .SetCommandValues(arguments)
        End With

        ' If the object metadata cannot be loaded, nothing on the sheet has changed yet, and the
        ' loader's message is returned.
        If Not DbLoader.LoadObjectInformation(connectionInfo) Then
            message = DbLoader.LastMessage()
            Return False
        End If

        ' The last used parameters are restored first. For OData function imports the user then
        ' confirms them in a dialog; cancelling returns False with a Nothing message, so the
        ' caller shows no error.
        connectionInfo.LoadLastParameters()
        If connectionInfo.ObjectType.IsODataFunctionImport Then
            If Not connectionInfo.EditParameters(True) Then
                message = Nothing
                Return False
            End If
        End If

        ' The top-left cell of the current table is the insert address. InsertListObject finds
        ' sd's list object there, removes it and creates the new one in its place.
        Dim address As String = CType(sd.ListObject.Range.Cells.Item(1, 1), Range).Address()
        Dim newSd As DbListObject = InsertListObject(sd.Worksheet, address, connectionInfo, False, Nothing, message)
        Return newSd IsNot Nothing
    End Function

    ''' <summary>
    ''' Replaces or creates a table at address. finishedStep records how far the work got; every
    ''' error message ends with it, and FinishInsertListObject continues the count through a ByRef
    ''' argument. Returns Nothing on failure, with details in message.
    ''' </summary>
    Friend Shared Function InsertListObject(ws As Worksheet, address As String, connectionInfo As DbConnectedObjectInfo, forceReloadDetails As Boolean, name As String, ByRef message As String) As DbListObject
        ' columns and excludedColumns start empty. When the old table has the same schema, they
        ' are replaced by its header order and formula columns. headers collects the source column
        ' names from the loaded array.
        Dim columns As IList(Of String) = New List(Of String)()
        Dim excludedColumns As ISet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim headers As ISet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim formatLoaded As Boolean = False
        Dim equalNameSchema As Boolean = False
        Dim oldValidationListObjects As IDictionary(Of String, String) = Nothing
        Dim arr(0, 0) As Object

        ' On the array path the data is loaded before anything on the sheet is touched, so a
        ' failed load leaves the existing table in place.
        If connectionInfo.NotUseQueryTable Then
            If Not DbLoader.LoadDataToArray(connectionInfo, arr) Then
                message = DbLoader.LastMessage()
                Return Nothing
            End If
            ' A Nothing array means the query returned no rows. The message names the query object
            ' and its type.
            If arr Is Nothing Then
                message = String.Format(CultureInfo.InvariantCulture, "{0}{1}{2} ({3})", LocalizationManager.GetString("The query returns no data"), vbCrLf, connectionInfo.QueryObject, connectionInfo.ObjectType.TypeName)
                Return Nothing
            End If
        End If

        Dim app As Application = ws.Application
        Dim wb As Workbook = CType(ws.Parent, Workbook)
        Dim finishedStep As Integer = 0
        ' The original ScreenUpdating and EnableEvents values are captured here and restored in
        ' the outer Finally. EnableEvents is written back only when it was originally True.
        Dim screenUpdating As Boolean = app.ScreenUpdating
        If screenUpdating Then ApplicationExtensions.ScreenUpdatingLogged(app, "DbDataTable.InsertListObject", False)
        Dim enableEvents As Boolean = app.EnableEvents

        Try
            ' The version is compared as a string. Below "14.0", the cell one row above and one
            ' column to the right of the target is selected first, but only when the target is not
            ' in row 1.
            If app.Version < "14.0" Then
                Dim addressOjbject As Range = ws.Range(address)
                If addressOjbject.Row > 1 Then
                    app.Goto(ws.Cells.Item(addressOjbject.Row - 1, addressOjbject.Column + 1))
                End If
                addressOjbject = Nothing
            End If

            finishedStep = 1
            ' The list object already at the address, if any, decides whether its format, columns
            ' and validation lists can be reused.
            Dim lo As ListObject = ws.Range(address).ListObject
            Dim sd As DbListObject
            If lo IsNot Nothing Then
                sd = DbListObjects.GetDbListObject(lo)
                finishedStep = 2
                ' Existing state is carried over only for this add-in's own tables, and only while
                ' the add-in is enabled for the workbook.
                If sd.IsSaveToDbTable AndAlso AddInGlobal.AddInEnabled(wb) Then
                    Dim requiredColumnNames As String = Nothing
                    Dim loadedColumnNames As String = Nothing
                    ' For HTTP queries the table is kept unchanged when formulas in its first row
                    ' depend on columns the new response lacks. An empty loadedColumnNames means
                    ' no field names came back at all, which gets a shorter message.
                    If Not CheckReloadHttpQuery(sd, connectionInfo, arr, requiredColumnNames, loadedColumnNames) Then
                        If String.IsNullOrEmpty(loadedColumnNames) Then
                            message = String.Format(CultureInfo.InvariantCulture,
                                LocalizationManager.GetString("{1}{0}{0}returns empty data"),
                                vbCrLf, connectionInfo.CommandText)
                        Else
                            message = String.Format(CultureInfo.InvariantCulture,
                            LocalizationManager.GetString("{1}{0}{0}returns the following fields:{0}{0}{2}{0}{0}The current table contains required fields that not matched:{0}{0}{3}{0}{0}You may remove formula columns that use absent data columns."),
                            vbCrLf, connectionInfo.CommandText, loadedColumnNames, requiredColumnNames)
                        End If
                        Return Nothing
                    End If

                    finishedStep = 3
                    DbColumnTranslation.RestoreTranslatedColumns(sd)
                    finishedStep = 4

                    ' Save Format.
                    If sd.LastLoadFormatDate <= DateTime.MinValue OrElse
                            Now.Subtract(sd.LastLoadFormatDate).TotalMilliseconds >= 5000 Then
                        DbTableFormat.SaveFormat(sd)
                    End If

                    finishedStep = 5
                    ' Pending edits in the change cache for an editable table are dropped, because
                    ' the table is about to be rebuilt.
                    If sd.IsEditable Then
                        DbChangeCache.RemoveSavedData(sd)
                    End If

                    ' When the new query has the same schema, name and type, the array path keeps
                    ' the existing header order and treats the table's formula columns as excluded
                    ' from the data.
                    equalNameSchema = DbObjectInfo.EqualSchemaNameType(sd, connectionInfo)
                    If connectionInfo.NotUseQueryTable Then
                        If equalNameSchema Then
                            columns = lo.HeaderList()
                            excludedColumns = lo.GetFormulaColumnSet()
                        End If
                    End If

                    ' The old validation-list mapping is passed on to CreateValidationLists at
                    ' step 28, so the rebuilt table can reuse it.
                    oldValidationListObjects = sd.ValidationListObjects
                End If
            End If

            finishedStep = 6
            If connectionInfo.NotUseQueryTable Then
                ' With no column layout from the old table (a new table, or a changed schema), the
                ' layout is taken from the stored format of the object.
                If columns Is Nothing OrElse columns.Count = 0 Then
                    DbTableFormat.GetFormatColumns(connectionInfo, columns, excludedColumns)
                End If
            End If

            finishedStep = 7
            Dim commentedRange As Range = Nothing
            If lo IsNot Nothing Then
                ' The old table is unregistered first. CommentFormulas returns a range whose
                ' formulas UncommentFormulas restores at step 37, after the new table exists.
                ' Task-pane parts under the old name are then removed.
                DbListObjects.RemoveListObject(lo, False)
                finishedStep = 8
                commentedRange = DbDataTableInsert.CommentFormulas(lo)
                TaskPaneManager.RemoveListObject(wb, lo.Name)
            End If

            finishedStep = 10
            ' COM errors while creating the table only fill in message. Execution still reaches
            ' FinishInsertListObject, which returns Nothing when no table or pivot table is found
            ' at the address.
            Try
                If connectionInfo.IsPivotTable Then
                    finishedStep = 11
                    With connectionInfo
                        If .NotUseQueryTable Then
                            DbDataTableInsert.CreateNonQueryPivotTable(ws, address, arr)
                        Else
                            DbDataTableInsert.CreateQueryPivotTable(ws, address, .Connection.ExcelConnectionString, .CommandText)
                        End If
                    End With
                ElseIf connectionInfo.NotUseQueryTable Then
                    ' Element (i, 0) of the loaded array holds a column name for each index of the
                    ' first dimension, so this loop gathers the source headers. They later become
                    ' sourceColumns for SaveFixedFields.
                    For i As Integer = 0 To arr.GetLength(0) - 1
                        headers.Add(CStr(arr(i, 0)))
                    Next
                    finishedStep = 12
                    ' formatLoaded is set by CreateNonQueryDataTable. It is forced back to False
                    ' when the schema changed, so FinishInsertListObject loads the full format
                    ' rather than formulas only.
                    DbDataTableInsert.CreateNonQueryDataTable(ws, address, arr, columns, excludedColumns, formatLoaded,
                                                              equalNameSchema, name,
                                                              Not connectionInfo.NotUseRowNumbers)
                    If Not equalNameSchema Then formatLoaded = False
                ElseIf connectionInfo.ObjectType.IsDb Then
                    ' The Excel query path is used only for database objects. Row numbers are
                    ' requested unless NotUseRowNumbers is set, and EncryptPasswords controls how
                    ' the connection string is protected.
                    finishedStep = 13
                    With connectionInfo
                        DbDataTableInsert.CreateQueryDataTable(ws, address, .Connection.ExcelConnectionString,
                            .CommandText, name, Not .NotUseRowNumbers, connectionInfo.DbWorkbook.EncryptPasswords)
                    End With
                Else
                    ' Any other object type leaves the sheet without a new table; message records
                    ' why, and FinishInsertListObject then returns Nothing.
                    message = LocalizationManager.GetString("Unknown object type to insert: {0}", connectionInfo.ObjectType.TypeName)
                End If
            Catch ex As COMException
                ' Error text is recorded only when alerts are displayed; otherwise the error is
                ' dropped silently.
                If app.DisplayAlerts Then
                    ' Step 13 with a stored routine adds advice about procedure messages ahead of
                    ' the exception details.
                    If finishedStep = 13 AndAlso connectionInfo.ObjectType.IsDbRoutine Then
                        message = LocalizationManager.GetString("Do not print messages from the stored procedures." & "\r\n" &
                                                               "For Microsoft SQL Server add the SET NOCOUNT ON statement after the AS keyword.") & vbCrLf & vbCrLf &
                                  ex.Message & vbCrLf & vbCrLf & ex.StackTrace
                        message &= vbCrLf &
                                   String.Format(CultureInfo.InvariantCulture,
                                                 "Finished step: {0}", finishedStep)
                    Else
                        message = ex.Message & vbCrLf & vbCrLf & ex.StackTrace
                        message &= vbCrLf &
                                   String.Format(CultureInfo.InvariantCulture,
                                                 "Finished step: {0}", finishedStep)
                    End If
                End If
            End Try

            ' On every path that reaches here, the result comes from FinishInsertListObject, which
            ' continues the step counter and may add to message.
            Return FinishInsertListObject(ws, address, connectionInfo, forceReloadDetails, headers, oldValidationListObjects,
                                          commentedRange, formatLoaded, finishedStep, message)
        Catch ex As COMException
            message = ex.Message & vbCrLf & vbCrLf & ex.StackTrace
            message &= vbCrLf &
                       String.Format(CultureInfo.InvariantCulture,
                                     "Finished step: {0}", finishedStep)
        Catch ex As OutOfMemoryException
            message = ex.Message & vbCrLf & vbCrLf & ex.StackTrace
            message &= vbCrLf &
                       String.Format(CultureInfo.InvariantCulture,
                                     "Finished step: {0}", finishedStep)
        Finally
            ' Restores settings captured before the Try, even when an error cut the insert short.
            If enableEvents Then app.EnableEvents = enableEvents
            ApplicationExtensions.ScreenUpdatingLogged(app, "DbDataTable.InsertListObject", screenUpdating)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Wraps the newly created table or pivot table and brings back its add-in state. Steps 15 to
    ''' 42 run in order; later steps depend on earlier ones, e.g. the object must be registered
    ''' before its formulas are fixed and before validation lists are built.
    ''' </summary>
    Private Shared Function FinishInsertListObject(ws As Worksheet, address As String, connectionInfo As DbConnectedObjectInfo,
                   forceReloadDetails As Boolean, sourceColumns As ISet(Of String),
                   currentValidationListObjects As IDictionary(Of String, String),
                   commentedRange As Range, formatLoaded As Boolean,
                   ByRef finishedStep As Integer, ByRef message As String) As DbListObject
        Dim app As Application = ws.Application
        Dim wb As Workbook = CType(ws.Parent, Workbook)

        finishedStep = 15
        Dim newListobject As ListObject
        Dim newSd As DbListObject
        Dim newPivotTable As PivotTable = Nothing
        ' A pivot table is found through the range at address, and a list object through the same
        ' range's ListObject property.
        If connectionInfo.IsPivotTable Then
            newListobject = Nothing
            newPivotTable = ws.Range(address).GetPivotTable()
        Else
            newListobject = ws.Range(address).ListObject
        End If

        ' When nothing was created, the workbook registry is still saved, since the old table was
        ' already unregistered. Then Nothing is returned.
        If newListobject Is Nothing AndAlso newPivotTable Is Nothing Then
            DbListObjects.SaveInWorkbook(wb)
            Return Nothing
        End If

        If newPivotTable IsNot Nothing Then
            finishedStep = 17
            ' A pivot table is only wrapped and registered; the format, formula and row fixes
            ' below apply to list objects alone.
            newSd = New DbListObject(newPivotTable, connectionInfo.DbWorkbook, connectionInfo, False)
            finishedStep = 18
            DbListObjects.AddListObject(newSd)
        Else
            finishedStep = 16
            ' Number and wrap formats are fixed from the first data row before the object is
            ' wrapped, registered and has its formulas re-applied.
            FixWrapTextAndFormats(newListobject)

            finishedStep = 17
            newSd = New DbListObject(newListobject, connectionInfo.DbWorkbook, connectionInfo, False)
            finishedStep = 18
            DbListObjects.AddListObject(newSd)

            ' sourceColumns is empty on the query-table path, because headers is filled only from
            ' the array, so the new table's own header set is used instead.
            If sourceColumns.Count = 0 Then
                sourceColumns = newListobject.HeaderSet()
            End If

            finishedStep = 19
            FixFormulas(newSd)
        End If


        finishedStep = 20
        ' For stored routines, SaveFixedFields receives the source columns and the formula columns
        ' found by FixFormulas.
        If newSd.ObjectType.IsDbRoutine Then
            DbSaver.SaveFixedFields(newSd, sourceColumns, newSd.FormulaColumns)
        End If

        finishedStep = 25
        ' If the array insert already applied the stored format, only formulas are loaded;
        ' otherwise the full format is loaded. The result decides step 30.
        If Not formatLoaded Then
            formatLoaded = DbTableFormat.LoadFormat(newSd)
        Else
            formatLoaded = DbTableFormat.LoadFormulasOnly(newSd)
        End If

        ' Remain this line to update hidden field cell changes.
        finishedStep = 26
        ' Reloading the change cache may append text to message.
        DbChangeCache.Reload(newSd, message)

        finishedStep = 27
        UpdateNamedCells(newSd)
        finishedStep = 28
        If newListobject IsNot Nothing Then
            ' Validation lists apply only to list objects and reuse the mapping saved from the old
            ' table. The registry is saved when selection-list formulas exist.
            dbValidation.CreateValidationLists(newSd, True, False, currentValidationListObjects)
            dbValidation.ReplaceIdWithNames(newSd)
            If newSd.SelectionListFormulas.Count > 0 Then
                DbListObjects.SaveInWorkbook(newSd.DbWorkbook)
            End If
        End If

        finishedStep = 29
        DbColumnTranslation.TranslateAndCommentColumns(newSd)
        finishedStep = 30
        ' With no stored format, a default one is applied. Otherwise the load time is stamped, and
        ' the 5000 ms check in InsertListObject reads it on the next insert.
        If Not formatLoaded Then
            DbTableFormat.LoadDefaultFormat(newSd)
        Else
            newSd.LastLoadFormatDate = Now
        End If

        If newListobject IsNot Nothing Then
            finishedStep = 31
            ' Row heights are fitted after all formats and wrap settings are in place.
            newListobject.Range.EntireRow.AutoFit()
        End If

        finishedStep = 35

        ' Scrolls only when no reloads are queued, the sheet is visible and active, and the table
        ' lies outside the visible range. The second SmallScroll argument scrolls up by the top
        ' visible row number: with row 40 at the top, it scrolls up 40 rows.
        If ObjectsToReload.Count = 0 AndAlso ws.Visible = XlSheetVisibility.xlSheetVisible AndAlso
                ws.Name = ExcelFunctions.GetSheetName(app.ActiveSheet) AndAlso
                app.Intersect(newSd.Range, app.ActiveWindow.VisibleRange) Is Nothing Then
            app.ActiveWindow.SmallScroll(, app.ActiveWindow.VisibleRange.Row)
        End If

        finishedStep = 36
        With connectionInfo
            ' Predefined names get the full object description, command text and connection
            ' details.
            DbNamedCells.UpdatePredefinedNames(ws, .QueryObject, .TranslatedName, .TranslatedDescription, .TranslatedComment,
                                               .CommandText, .Connection.ExcelConnectionString, .Connection.FileName, .Connection.FullFileName)
        End With

        ' This code can set the application to look like it has hung.
        finishedStep = 37
        ' Restores the formulas set aside at step 8 before the old table was removed.
        DbDataTableInsert.UncommentFormulas(commentedRange)

        finishedStep = 40
        ' forceReloadDetails is passed through to decide how the cursor and details are refreshed.
        newSd.UpdateCursorAfterReload(forceReloadDetails)

        finishedStep = 41
        ' Re-applying an existing AutoFilter makes its criteria cover the newly loaded rows.
        If newSd.ListObject IsNot Nothing AndAlso newSd.ListObject.AutoFilter IsNot Nothing Then
            newSd.ListObject.AutoFilter.ApplyFilter()
        End If

        finishedStep = 42
        Return newSd
    End Function

    ''' <summary>
    ''' A smaller insert for validation-list tables. It reuses no old state, loads no format and
    ''' does no formula fixing; names are made unique in the data before or after creation,
    ''' depending on the path.
    ''' </summary>
    Friend Shared Function InsertValidationListObject(ws As Worksheet, address As String, connectionInfo As DbConnectedObjectInfo, name As String, ByRef message As String) As DbListObject
        Dim arr(0, 0) As Object
        If connectionInfo.NotUseQueryTable Then
            If Not DbLoader.LoadDataToArray(connectionInfo, arr) Then
                message = DbLoader.LastMessage()
                Return Nothing
            End If
            If arr Is Nothing Then
                message = String.Format(CultureInfo.InvariantCulture, "{0}{1}{2} ({3})", LocalizationManager.GetString("The query returns no data"), vbCrLf, connectionInfo.QueryObject, connectionInfo.ObjectType.TypeName)
                Return Nothing
            End If
        End If

        Dim app As Application = ws.Application
        Dim wb As Workbook = CType(ws.Parent, Workbook)

        Dim finishedStep As Integer = 0
        Dim screenUpdating As Boolean = app.ScreenUpdating
        If screenUpdating Then ApplicationExtensions.ScreenUpdatingLogged(app, "DbDataTable.InsertValidationListObject", False)
        Dim enableEvents As Boolean = app.EnableEvents

        Try
            Try
                If connectionInfo.NotUseQueryTable Then
                    Dim formatLoaded As Boolean = False
                    ' Names in the array are made unique before the table is created. The call
                    ' passes no column layout, no name-schema match and no row numbers.
                    dbValidation.MakeUniqueNames(arr, True)
                    finishedStep = 1
                    DbDataTableInsert.CreateNonQueryDataTable(ws, address, arr, Nothing, Nothing, formatLoaded, False, name, False)
                ElseIf connectionInfo.ObjectType.IsDb Then
                    finishedStep = 2
                    With connectionInfo
                        DbDataTableInsert.CreateQueryDataTable(ws, address, .Connection.ExcelConnectionString,
                                .CommandText, name, False, connectionInfo.DbWorkbook.EncryptPasswords)
                    End With
                Else
                    message = LocalizationManager.GetString("Unknown object type to insert: {0}", connectionInfo.ObjectType.TypeName)
                End If
            Catch ex As COMException
                ' As in InsertListObject, error text is recorded only when alerts are displayed;
                ' step 2 with a stored routine adds the procedure advice.
                If ws.Application.DisplayAlerts Then
                    If finishedStep = 2 AndAlso connectionInfo.ObjectType.IsDbRoutine Then
                        message = LocalizationManager.GetString("Do not print messages from the stored procedures." & "\r\n" &
                                                               "For Microsoft SQL Server add the SET NOCOUNT ON statement after the AS keyword.") & vbCrLf & vbCrLf &
                                  ex.Message & vbCrLf & vbCrLf & ex.StackTrace
                        message &= vbCrLf &
                                   String.Format(CultureInfo.InvariantCulture,
                                                 "Finished step: {0}", finishedStep)
                    Else
                        message = ex.Message & vbCrLf & vbCrLf & ex.StackTrace
                        message &= vbCrLf &
                                   String.Format(CultureInfo.InvariantCulture,
                                                 "Finished step: {0}", finishedStep)
                    End If
                End If
            End Try

            finishedStep = 3
            ' If no table exists at the address after creation, the registry is saved and Nothing
            ' is returned.
            Dim newListObject As ListObject = ws.Range(address).ListObject
            Dim newSd As DbListObject
            If newListObject Is Nothing Then
                DbListObjects.SaveInWorkbook(wb)
                Return Nothing
            End If

            finishedStep = 4
            newSd = New DbListObject(newListObject, connectionInfo.DbWorkbook, connectionInfo, False)
            finishedStep = 5
            DbListObjects.AddListObject(newSd)
            ' On the Excel query path the data never passed through MakeUniqueNames, so names are
            ' made unique on the created table instead.
            If newSd.ObjectType.IsDb Then
                dbValidation.MakeValidationUniqueNames(newSd)
            End If

            Return newSd
        Catch ex As COMException
            message = ex.Message & vbCrLf & vbCrLf & ex.StackTrace
            message &= vbCrLf &
                       String.Format(CultureInfo.InvariantCulture,
                                     "Finished step: {0}", finishedStep)
        Catch ex As OutOfMemoryException
            message = ex.Message & vbCrLf & vbCrLf & ex.StackTrace
            message &= vbCrLf &
                       String.Format(CultureInfo.InvariantCulture,
                                     "Finished step: {0}", finishedStep)
        Finally
            If enableEvents Then app.EnableEvents = enableEvents
            ApplicationExtensions.ScreenUpdatingLogged(app, "DbDataTable.InsertValidationListObject", screenUpdating)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns False only when the new HTTP query hits the same endpoint as the table and the new
    ''' data lacks a column that the first data row's formulas reference, or when the data is empty.
    ''' Every other case returns True and the insert goes ahead.
    ''' </summary>
    Private Shared Function CheckReloadHttpQuery(sd As DbListObject, connectionInfo As DbConnectedObjectInfo, ByVal arr As Object(,),
                                                 ByRef requiredColumnNames As String,
                                                 ByRef loadedColumnNames As String) As Boolean
        If Not connectionInfo.ObjectType.IsHttp Then Return True

        Dim existingQuery As String = sd.CommandText
        Dim newQuery As String = connectionInfo.CommandText
        ' Query strings are cut at the first "?" and compared case-insensitively. For example,
        ' ".../items?page=1" and ".../Items?page=2" count as the same endpoint, so the column
        ' check runs.
        If existingQuery.Contains("?") Then existingQuery = existingQuery.Substring(0, existingQuery.IndexOf("?"c))
        If newQuery.Contains("?") Then newQuery = newQuery.Substring(0, newQuery.IndexOf("?"c))
        If Not String.Equals(existingQuery, newQuery, StringComparison.OrdinalIgnoreCase) Then Return True

        ' A table without data rows has no formulas to check.
        Dim firstRow As Range = sd.ListObject.DataBodyRange
        If firstRow Is Nothing Then Return True

        firstRow = CType(firstRow.Rows.Item(1), Range)
        ' If either dimension of the array has length 1, the load counts as empty. False is
        ' returned with loadedColumnNames unset, which the caller reports as empty data.
        Dim cols As Integer = arr.GetLength(1) - 1
        Dim rows As Integer = arr.GetLength(0) - 1
        If cols = 0 OrElse rows = 0 Then Return False

        Dim referencedRanges As Range = Nothing
        Try
            ' DirectPrecedents raises a COM error when a cell has no precedents; that case is
            ' treated as no references.
            referencedRanges = firstRow.DirectPrecedents
        Catch ex As COMException
            referencedRanges = Nothing
        End Try
        If referencedRanges Is Nothing OrElse referencedRanges.Count = 0 Then Return True

        Dim app As Application = firstRow.Application

        Dim requiredColumns As New List(Of String)()
        ' Only precedents inside the first data row that are not themselves formulas count.
        ' Offset(-1, 0) from such a cell reaches the header row, because firstRow is the first
        ' data row.
        For Each r As Range In referencedRanges
            If app.Intersect(r, firstRow) IsNot Nothing Then
                Dim fo As Object = r.Formula
                If fo Is Nothing OrElse Not CStr(fo).StartsWith("=", StringComparison.Ordinal) Then
                    Dim c As Range = r.Offset(-1, 0)
                    requiredColumns.Add(CStr(c.Value))
                End If
            End If
        Next

        Dim loadedColumns As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim sb As New StringBuilder
        Dim v As Object
        ' Non-empty string names from the array go into a case-insensitive set and into a comma
        ' list that starts with an extra ", ".
        For i As Integer = 0 To rows
            v = arr(i, 0)
            If v IsNot Nothing AndAlso TypeOf (v) Is String AndAlso CStr(v).Length <> 0 Then
                loadedColumns.Add(CStr(v))
                sb.Append(", ")
                sb.Append(CStr(v))
            End If
        Next

        requiredColumnNames = String.Join(", ", requiredColumns.ToArray())
        ' Substring(2) drops the leading separator: names "A" and "B" give ", A, B", which becomes
        ' "A, B".
        loadedColumnNames = sb.ToString().Substring(2)
        ' One missing required column is enough to return False. Matching ignores case.
        For Each cn As String In requiredColumns
            If Not loadedColumns.Contains(cn) Then Return False
        Next
        Return True
    End Function

    Friend Shared Function ReloadQuery(sd As DbListObject, reloadObjectInformation As Boolean, forceReloadDetails As Boolean) As Boolean
        ' A Nothing table returns False before anything is shown.
        If sd Is Nothing Then Return False

        Dim message As String = Nothing
        Dim result As Boolean = ReloadQuery(sd, reloadObjectInformation, forceReloadDetails, message)
        If Not String.IsNullOrEmpty(message) AndAlso sd.Application.DisplayAlerts Then
            MsgBox(message, MsgBoxStyle.Exclamation, "SaveToDB Reload Query")
        End If
        Return result
    End Function

    ''' <summary>
    ''' Refreshes a table in place. sd is switched to its connected object, so a pivot table built
    ''' on another add-in table reloads that source table and is then refreshed from it.
    ''' </summary>
    Friend Shared Function ReloadQuery(sd As DbListObject, reloadObjectInformation As Boolean, forceReloadDetails As Boolean, ByRef message As String) As Boolean
        If sd Is Nothing Then Return False

        Dim connInfo As DbWorkbook = sd.DbWorkbook
        Dim oldParentSd As DbListObject = sd
        sd = sd.ConnectedObject
        ' isChildPivotTable is True when the caller passed a pivot table whose connected object is
        ' a different table.
        Dim isChildPivotTable As Boolean = oldParentSd.IsPivotTable AndAlso Not ReferenceEquals(sd, oldParentSd)
        Dim isReloadListObject As Boolean = sd.ListObject IsNot Nothing
        Dim app As Application = sd.Application
        Dim screenUpdating As Boolean = app.ScreenUpdating
        If screenUpdating Then ApplicationExtensions.ScreenUpdatingLogged(app, "DbDataTable.ReloadQuery", False)

        Try
            ' Command values are updated before the metadata reload, so LoadObjectInformation
            ' works from the current context.
            UpdateCommandContextValues(sd, reloadObjectInformation)
            If Not ReloadObjectMetadata(sd, message, reloadObjectInformation) Then Return False

            Dim commandTextChanged As Boolean = sd.CommandTextChanged
            ' Without a metadata reload, changed command text still needs the values reloaded; a
            ' failure returns the loader's message.
            If Not reloadObjectInformation AndAlso commandTextChanged AndAlso Not DbLoader.LoadValues(sd, True) Then
                message = DbLoader.LastMessage()
                Return False
            End If

            If isReloadListObject Then
                ' Validation lists are reset before either list-object refresh path runs.
                dbListEditor.ResetValidationLists(sd)
                If sd.ListObject.HasQueryTable() Then
                    If Not ReloadQueryTable(sd, message, reloadObjectInformation, commandTextChanged, forceReloadDetails) Then
                        Return False
                    End If
                ElseIf Not ReloadNonQueryTable(sd, message, forceReloadDetails) Then
                    Return False
                End If
                If isChildPivotTable Then
                    If reloadObjectInformation Then
                        ' After the source table reloads, the child pivot table gets validation
                        ' items only on a metadata reload. It is refreshed in every case.
                        ExcelApp.dbPivotTable.AddValidationListItems(oldParentSd.PivotTable)
                    End If
                    oldParentSd.PivotTable.RefreshTable()
                End If
            ElseIf sd.PivotTable IsNot Nothing Then
                If sd.PivotTable.HasDatabaseQueryTable() Then
                    ' An Excel-query pivot table refreshes its cache and then updates predefined
                    ' names. An array-fed one gets a new recordset instead.
                    If Not ReloadQueryPivotTable(sd) Then
                        Return False
                    End If
                    UpdatePredefinedNamedCells(sd, reloadObjectInformation)
                ElseIf Not ReloadNonQueryPivotTable(sd, message) Then
                    Return False
                End If
            End If
        Catch ex As COMException
            ' This one COM error code is reported with its message only; every other COM error
            ' also gets its stack trace.
            If ex.ErrorCode = -2147217842 Then
                message = ex.Message
            Else
                message = ex.Message & vbCrLf & ex.StackTrace
            End If
            Return False
        Finally
            ' Screen updating is restored only when it was on at the start.
            If screenUpdating Then ApplicationExtensions.ScreenUpdatingLogged(app, "DbDataTable.ReloadQuery", screenUpdating)
        End Try

        ' The list editor is shown only after a successful list-object reload, and only when
        ' screen updating was on.
        If isReloadListObject Then
            If screenUpdating Then dbListEditor.ShowListEditor(TryCast(app.Selection, Range), connInfo, Nothing)
        End If

        Return True
    End Function

    ''' <summary>
    ''' With a metadata reload, sheet context values overwrite only keys the object already has in
    ''' CommandValues, so extra context names are ignored. Without it, only the "datalanguage" value
    ''' is refreshed from the workbook.
    ''' </summary>
    Private Shared Sub UpdateCommandContextValues(sd As DbListObject, reloadObjectInformation As Boolean)
        If Not sd.ObjectType.IsCommandValuesSupported Then Return

        If reloadObjectInformation Then
            Dim arguments As IDictionary(Of String, Object) = DbNamedCells.GetContextValues(sd.Worksheet)
            Dim currentValues As IDictionary(Of String, Object) = sd.CommandValues
            For Each key As String In arguments.Keys
                If currentValues.ContainsKey(key) Then
                    sd(key) = arguments(key)
                End If
            Next
        Else
            sd("datalanguage") = sd.DbWorkbook.DataLanguage
        End If
    End Sub

    Private Shared Function ReloadObjectMetadata(sd As DbListObject, ByRef message As String, reloadObjectInformation As Boolean) As Boolean
        ' Nothing is done unless a metadata reload was requested or the object reports that
        ' metadata is required.
        If Not reloadObjectInformation AndAlso Not sd.MetaDataRequired Then Return True

        ' Task-pane handler objects are recorded before the reload. Any still present afterwards
        ' is removed from the set, and the ones left lost their handler, so their task parts are
        ' removed. For example, {A, B} before and {B} after removes A.
        Dim taskpaneHandlers As New HashSet(Of String)()
        For Each callHandler As DbHandlerInfo In sd.Handlers
            If callHandler.IsTaskPane Then taskpaneHandlers.Add(callHandler.HandlerQueryObject)
        Next

        If Not DbLoader.LoadObjectInformation(sd) Then
            message = DbLoader.LastMessage()
            Return False
        End If
        ' The registry is saved right after new metadata is loaded.
        DbListObjects.SaveInWorkbook(sd.DbWorkbook)

        For Each callHandler As DbHandlerInfo In sd.Handlers
            If callHandler.IsTaskPane Then taskpaneHandlers.Remove(callHandler.HandlerQueryObject)
        Next
        For Each handlerObject As String In taskpaneHandlers
            TaskPaneManager.RemoveTaskPart(sd, handlerObject)
        Next

        Return True
    End Function

    ''' <summary>
    ''' Rebuilds an array-fed table at its own top-left cell, using sd itself as the connection info
    ''' and keeping its name for validation-list tables.
    ''' </summary>
    Private Shared Function ReloadNonQueryTable(sd As DbListObject, ByRef message As String, forceReloadDetails As Boolean) As Boolean
        Dim address As String = CType(sd.ListObject.Range.Cells.Item(1, 1), Range).Address()

        If sd.IsValidationListObject Then
            sd = InsertValidationListObject(sd.Worksheet, address, sd, sd.Name, message)
        Else
            sd = InsertListObject(sd.Worksheet, address, sd, forceReloadDetails, Nothing, message)
        End If

        ' When the insert fails without its own message, the loader's last message is used.
        If sd Is Nothing Then
            If String.IsNullOrEmpty(message) Then
                message = DbLoader.LastMessage()
            End If
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Refreshes an Excel query table in place. The original command text and type are saved first,
    ''' so a failed refresh can put them back before the exception is rethrown.
    ''' </summary>
    Private Shared Function ReloadQueryTable(sd As DbListObject, ByRef message As String, reloadObjectInformation As Boolean, commandTextChanged As Boolean, ByVal forceReloadDetails As Boolean) As Boolean
        Dim lo As ListObject = sd.ListObject
        Dim table As QueryTable = lo.QueryTable

        Dim commandText As String = CStr(table.CommandText)
        Dim cmdType As XlCmdType = table.CommandType

        sd.UpdateListObjectCommandText()
        sd.PrepareQueryTableRefresh()

        Dim resetCommandText As Boolean = False
        ' At most one retry. On the one listed error code, for objects that are not complex
        ' selects, the command text is reset and rebuilt and the refresh runs again. A second
        ' failure or any other error restores connection, type and text and rethrows. IsMyUpdating
        ' is set only while each refresh attempt runs.
        Do
            DbListObject.IsMyUpdating = True
            Try
                table.Refresh(False)
                sd.FinishQueryTableRefresh()
                Exit Do
            Catch ex As COMException
                If Not resetCommandText AndAlso Not sd.ObjectType.IsDbComplexSelect AndAlso ex.ErrorCode = -2146827284 Then
                    sd.ResetCommandText()
                    sd.UpdateListObjectCommandText()
                    resetCommandText = True
                Else
                    ' The connection is restored from sd's connection string, protected according
                    ' to EncryptPasswords and converted to the array form the QueryTable accepts.
                    table.Connection = ExcelFunctions.StringToArray(PasswordProtection.ProtectConnectionString(sd.Connection.ExcelConnectionString, sd.DbWorkbook.EncryptPasswords))
                    table.CommandType = cmdType
                    table.CommandText = commandText

                    Throw
                End If
            Finally
                DbListObject.IsMyUpdating = False
            End Try
        Loop

        ' After a refresh the same fixes as on insert follow: formats, formulas and, for routines,
        ' fixed fields from the new header set.
        FixWrapTextAndFormats(lo)
        FixFormulas(sd)
        If sd.ObjectType.IsDbRoutine Then DbSaver.SaveFixedFields(sd, lo.HeaderSet(), sd.FormulaColumns)

        ' Remain this line to update hidden field cell changes.
        DbChangeCache.Reload(sd, message)

        UpdatePredefinedNamedCells(sd, reloadObjectInformation)
        UpdateNamedCells(sd)

        ' Validation lists are rebuilt only on a metadata reload or changed command text, and COM
        ' errors there are ignored. Replacing IDs with names always runs.
        If reloadObjectInformation OrElse commandTextChanged Then
            Try
                dbValidation.CreateValidationLists(sd, reloadObjectInformation, commandTextChanged, Nothing)
                If sd.SelectionListFormulas.Count > 0 Then
                    DbListObjects.SaveInWorkbook(sd.DbWorkbook)
                End If
            Catch ex As COMException
            End Try
        End If
        dbValidation.ReplaceIdWithNames(sd)

        DbColumnTranslation.TranslateAndCommentColumns(sd)

        ' Column numbers are reloaded before the cursor update.
        sd.LoadColumnNumbers()
        sd.UpdateCursorAfterReload(forceReloadDetails)

        Return True
    End Function

    ''' <summary>
    ''' A metadata reload refreshes every predefined name from the object description. Otherwise
    ''' only the command text and connection string names are updated.
    ''' </summary>
    Private Shared Sub UpdatePredefinedNamedCells(sd As DbListObject, reloadObjectInformation As Boolean)
        If reloadObjectInformation Then
            With sd
                DbNamedCells.UpdatePredefinedNames(.Worksheet, .QueryObject, .TranslatedName, .TranslatedDescription, .TranslatedComment,
                                                    .CommandText, .Connection.ExcelConnectionString, .Connection.FileName, .Connection.FullFileName)
            End With
        Else
            DbNamedCells.UpdatePredefinedNames(sd.Worksheet, sd.CommandText, sd.Connection.ExcelConnectionString)
        End If
    End Sub

    ''' <summary>
    ''' Writes each parameter's value to the named cell of the same name and its display value to
    ''' the name with "__name" added; for example, parameter Year fills "Year" and "Year__name".
    ''' Objects without parameters do this for ribbon fields instead.
    ''' </summary>
    Friend Shared Sub UpdateNamedCells(sd As DbListObject)
        Dim ws As Worksheet = sd.Worksheet
        If sd.ObjectType.IsParametersSupported() Then
            For Each entry As DbParameterInfo In sd.Parameters
                DbNamedCells.UpdateNamedCell(ws, entry.Name, sd.CommandValue(entry.Name))
                DbNamedCells.UpdateNamedCell(ws, entry.Name & "__name", sd.CommandRibbonValue(entry.Name))
            Next
        Else
            For Each entry As DbFieldBaseInfo In sd.Fields
                If entry.IsOnRibbon Then
                    DbNamedCells.UpdateNamedCell(ws, entry.Name, sd.CommandValue(entry.Name))
                    DbNamedCells.UpdateNamedCell(ws, entry.Name & "__name", sd.CommandRibbonValue(entry.Name))
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Refreshes an Excel-query pivot table with ManualUpdate switched on if it was off. It uses
    ''' the same single-retry rule as ReloadQueryTable but restores only the cache's command type
    ''' and text on failure.
    ''' </summary>
    Private Shared Function ReloadQueryPivotTable(sd As DbListObject) As Boolean
        Dim pt As PivotTable = sd.PivotTable
        Dim cache As PivotCache = pt.PivotCache
        Dim manualUpdate As Boolean = pt.ManualUpdate
        If Not manualUpdate Then
            pt.ManualUpdate = True
        End If
        Dim commandText As String = CStr(cache.CommandText)
        Dim cmdType As XlCmdType = cache.CommandType

        sd.UpdateListObjectCommandText()

        Dim resetCommandText As Boolean = False
        Do
            DbListObject.IsMyUpdating = True
            Try
                cache.Refresh()
                pt.RefreshTable()
                Exit Do
            Catch ex As COMException
                If Not resetCommandText AndAlso Not sd.ObjectType.IsDbComplexSelect AndAlso ex.ErrorCode = -2146827284 Then
                    sd.ResetCommandText()
                    sd.UpdateListObjectCommandText()
                    resetCommandText = True
                Else
                    cache.CommandType = cmdType
                    cache.CommandText = commandText

                    Throw
                End If
            Finally
                DbListObject.IsMyUpdating = False
            End Try
        Loop

        ' ManualUpdate is switched back only when this method turned it on.
        If Not manualUpdate Then
            pt.ManualUpdate = manualUpdate
        End If
        Return True
    End Function

    ''' <summary>
    ''' Refreshes an array-fed pivot table by replacing its cache recordset with one built from
    ''' freshly loaded data. Empty data returns False with a message.
    ''' </summary>
    Private Shared Function ReloadNonQueryPivotTable(sd As DbListObject, ByRef message As String) As Boolean
        Dim arr(0, 0) As Object
        If Not DbLoader.LoadDataToArray(sd, arr) Then
            message = DbLoader.LastMessage()
            Return False
        End If

        If arr Is Nothing Then
            message = String.Format(CultureInfo.InvariantCulture, "{0}{1}{2} ({3})", LocalizationManager.GetString("The query returns no data"), vbCrLf, sd.QueryObject, sd.ObjectType.TypeName)
            Return False
        End If

        Dim pt As PivotTable = sd.PivotTable
        Dim cache As PivotCache = pt.PivotCache
        Dim manualUpdate As Boolean = pt.ManualUpdate
        If Not manualUpdate Then
            pt.ManualUpdate = True
        End If

        cache.Recordset = DbDataTableInsert.GetRecordSet(arr)
        ' ManualUpdate is cleared before RefreshTable, so the pivot table rebuilds from the new
        ' recordset.
        pt.ManualUpdate = False
        If Not manualUpdate Then
            pt.ManualUpdate = manualUpdate
        End If
        pt.RefreshTable()

        Return True
    End Function

    ''' <summary>
    ''' Fixes column formats and wrapping from the first data row, since the headerRange variable
    ''' holds the data body. Dates outside the literal bounds get the General format.
    ''' Numeric-looking strings in General columns are switched to text format "@". Wrap settings in
    ''' the first row are then copied to whole columns.
    ''' </summary>
    Friend Shared Sub FixWrapTextAndFormats(lo As ListObject)
        Dim headerRange As Range = lo.DataBodyRange()

        If headerRange IsNot Nothing Then
            Dim app As Application = headerRange.Application
            Dim r As Range = CType(headerRange.Rows.Item(1), Range)
            Dim val As Object = Nothing
            Dim hasError As Boolean = False

            Try
                val = r.Value
                If val Is Nothing Then Return
                ' A single-cell row returns a scalar instead of an array, so one-column tables
                ' leave the method here, before the wrap pass.
                If Not TypeOf (val) Is Object(,) Then Return

                Dim arr As Object(,) = CType(val, Object(,))

                For i As Integer = 1 To arr.GetUpperBound(1)
                    Dim v As Object = arr(1, i)
                    If v IsNot Nothing Then
                        If TypeOf v Is Date Then
                            Dim d As Date = CType(v, Date)
                            ' Dates before the lower bound or after the upper one cannot be shown
                            ' as dates, so the whole column becomes General.
                            If d < #12/30/1899# OrElse d > #12/31/9999# Then
                                CType(headerRange.Columns.Item(i), Range).NumberFormat = "General"
                            ElseIf d > #1/1/1900# AndAlso d < #1/1/1970# OrElse d > #1/1/2050# Then
                                Dim headerColumn As Range = CType(headerRange.Columns.Item(i), Range)
                                Try
                                    val = headerColumn.Value
                                Catch ex As COMException
                                    headerColumn.NumberFormat = "General"
                                End Try
                            End If
                        ElseIf TypeOf v Is String AndAlso IsNumeric(CStr(v)) Then
                            Dim headerColumn As Range = CType(headerRange.Columns.Item(i), Range)
                            Dim f As Object = headerColumn.NumberFormat

                            ' Only General columns are changed to text, so a number format set by
                            ' the user stays.
                            If TypeOf (f) Is String AndAlso String.Equals(CStr(f), "General", StringComparison.Ordinal) Then
                                headerColumn.NumberFormat = "@"
                            End If
                        End If
                    End If
                Next
            Catch ex As COMException
                ' After any COM error in the first pass, the second loop re-reads each cell and
                ' sets General on columns whose cell throws.
                hasError = True
            End Try

            Dim wrapRange As Range = Nothing
            Dim columnIndex As Integer = 0
            For Each cell As Range In r.Cells
                columnIndex += 1
                Try
                    ' WrapText is DBNull when the cell mixes settings; such cells are skipped.
                    ' Wrapped columns are gathered with Union so one write covers them all.
                    If Not TypeOf cell.WrapText Is DBNull AndAlso CBool(cell.WrapText) Then
                        If wrapRange Is Nothing Then
                            wrapRange = CType(headerRange.Columns.Item(columnIndex), Range)
                        Else
                            wrapRange = app.Union(wrapRange, CType(headerRange.Columns.Item(columnIndex), Range))
                        End If
                    End If
                Catch ex As COMException
                End Try
                If hasError Then
                    Try
                        val = cell.Value
                    Catch ex As COMException
                        Dim c As Range = CType(headerRange.Columns.Item(columnIndex), Range)
                        c.NumberFormat = "General"
                    End Try
                End If
            Next

            If wrapRange IsNot Nothing Then
                Try
                    wrapRange.WrapText = True
                Catch ex As COMException
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Re-applies formulas after a load. A formula text in the first data row, or a Formula handler
    ''' for the column, decides the formula. If rows 2 and 3 hold the same text, the whole column is
    ''' set at once and recorded in FormulaColumns. Otherwise each cell gets its own text from the
    ''' loaded values.
    ''' </summary>
    Private Shared Sub FixFormulas(sd As DbListObject)
        sd.FormulaColumnsLoaded = True
        sd.FormulaColumns.Clear()

        Dim lo As ListObject = sd.ListObject
        ' Tables with fewer than two columns keep no formula columns; FormulaColumns stays empty.
        If lo.ListColumns.Count < 2 Then Return

        Dim headerRange As Range = lo.DataBodyRange()
        If headerRange Is Nothing Then Return

        Dim rowCount As Integer = headerRange.Rows.Count

        ' With two or more columns, Value2 of the first row is a 1-based two-dimensional array.
        Dim arr As Object(,) = CType(CType(headerRange.Rows.Item(1), Range).Value2, Object(,))

        Dim app As Application = headerRange.Application
        Dim hasHandlersOfFormulas As Boolean = sd.HasHandlersOfFormulas
        Dim formulas As Dictionary(Of String, String) = Nothing
        ' Formula handlers are keyed by column name without case. A handler formula overrides the
        ' first-row value for that column.
        If hasHandlersOfFormulas Then
            formulas = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each h As DbHandlerInfo In sd.Handlers
                If h.EventType = DbHandlerInfo.DbEventType.Formula AndAlso Not String.IsNullOrEmpty(h.Formula) Then
                    formulas(h.ColumnName) = h.Formula
                End If
            Next
        End If

        ' The insert object's field list is used only when the insert procedure is a table.
        Dim di As DbConnectedObjectInfo = If(sd.InsertProcedureType.IsDbTable, sd.GetInsertObject(), Nothing)

        ' Events are disabled while formulas are written and re-enabled in the Finally block.
        Dim reEnableEvents As Boolean = app.EnableEvents
        If reEnableEvents Then app.EnableEvents = False

        Try
            For columnIndex As Integer = 1 To arr.GetUpperBound(1)
                Dim listCol As ListColumn = Nothing
                Dim cn As String = Nothing
                Dim oldFormula As String = Nothing

                If hasHandlersOfFormulas Then
                    listCol = lo.ListColumns(columnIndex)
                    cn = listCol.Name
                    If Not formulas.TryGetValue(cn, oldFormula) Then
                        oldFormula = Nothing
                    End If
                End If

                Dim fo As Object = If(oldFormula Is Nothing, arr(1, columnIndex), oldFormula)

                If ExcelFunctions.IsPossibleFormula(fo) Then
                    Dim firstF As String = CStr(fo)
                    Dim isDdeFormula As Boolean = ExcelFunctions.IsDdeFormula(firstF)
                    ' DDE formulas are always written cell by cell.
                    If isDdeFormula OrElse ExcelFunctions.IsRegularFormula(firstF) Then
                        If listCol Is Nothing Then
                            listCol = lo.ListColumns(columnIndex)
                        End If
                        Dim column As Range = listCol.DataBodyRange
                        Dim checkColumn As Boolean = isDdeFormula
                        ' Rows 2 and up to 3 are compared with the first-row text. With 5 rows,
                        ' rows 2 and 3 are checked; with 2 rows, only row 2. A handler formula is
                        ' never checked this way.
                        If Not checkColumn AndAlso String.IsNullOrEmpty(oldFormula) AndAlso rowCount > 1 Then
                            For i As Integer = 2 To If(rowCount >= 3, 3, 2)
                                If Not String.Equals(firstF, CStr(CType(column.Cells.Item(i, 1), Range).Value), StringComparison.Ordinal) Then
                                    checkColumn = True
                                    Exit For
                                End If
                            Next
                        End If

                        If checkColumn Then
                            If di IsNot Nothing Then
                                If String.IsNullOrEmpty(cn) Then cn = listCol.Name
                                Dim absentF As DbFieldInfo = Nothing
                                ' Per-cell rewriting is skipped for a column the insert object
                                ' holds as non-computed text.
                                If di.TryGetFieldByName(cn, absentF) AndAlso
                                        absentF.ExcelDataType = DbExcelType.Text _
                                                AndAlso Not absentF.IsComputed Then
                                    Continue For
                                End If
                            End If
                            ' Values are read once. from0 shifts the array's lower bound so that i
                            ' = 1 reads the first element; with a lower bound of 1, from0 is 0.
                            Dim columnArr As Object(,) = RangeExtensions.GetRangeValueArray(column)

                            Dim from0 As Integer = columnArr.GetLowerBound(0) - 1
                            Dim to1 As Integer = columnArr.GetLowerBound(1)
                            For i As Integer = 1 To rowCount
                                Dim cellR As Range = CType(column.Cells.Item(i, 1), Range)
                                ' On the first cell that takes no formula, the cells before it are
                                ' written back as plain values from the array and the loop stops.
                                If Not SetRangeFormula(cellR, CStr(columnArr(i + from0, to1))) Then
                                    For r As Integer = 1 To i - 1
                                        CType(column.Cells.Item(r, 1), Range).Value = columnArr(r + from0, to1)
                                    Next
                                    Exit For
                                End If
                            Next
                        ElseIf SetRangeFormula(column, firstF) Then
                            If String.IsNullOrEmpty(cn) Then cn = listCol.Name
                            sd.FormulaColumns.Add(cn)
                        End If
                    End If
                End If
            Next
        Finally
            If reEnableEvents Then app.EnableEvents = reEnableEvents
        End Try

        ' RowCount is taken from the table after all formula writes.
        sd.RowCount = lo.ListRows.Count
    End Sub

    ''' <summary>
    ''' Tries FormulaR1C1, Formula, FormulaR1C1Local and then FormulaLocal, returning True on the
    ''' first that does not raise a COM error. A formula written with local function names or
    ''' separators fails the invariant setters and is taken by a local one. False means all four
    ''' failed.
    ''' </summary>
    Private Shared Function SetRangeFormula(r As Range, formula As String) As Boolean
        For i As Integer = 0 To 3
            Try
                Select Case i
                    Case 0
                        r.FormulaR1C1 = formula
                        Return True
                    Case 1
                        r.Formula = formula
                        Return True
                    Case 2
                        r.FormulaR1C1Local = formula
                        Return True
                    Case 3
                        r.FormulaLocal = formula
                        Return True
                End Select
            Catch ex As COMException
            End Try
        Next
        Return False
    End Function

    ''' <summary>
    ''' Runs after Excel refreshes a table on its own. It applies the same format and formula fixes,
    ''' and for add-in tables it reloads or checks metadata, then refreshes validation, change cache
    ''' and translations.
    ''' </summary>
    Friend Shared Sub UpdateAfterExcelRefresh(sd As DbListObject)
        FixWrapTextAndFormats(sd.ListObject)
        FixFormulas(sd)

        If sd.IsSaveToDbTable Then
            Dim app As Application = sd.Application

            Dim screenUpdating As Boolean = app.ScreenUpdating
            ' Screen updating is turned off only when column translation needs it.
            If screenUpdating AndAlso DbColumnTranslation.RequiredScreenUpdatingOff(sd) Then
                ApplicationExtensions.ScreenUpdatingLogged(app, "DbDataTable.UpdateAfterExcelRefresh", False)
            End If
            Dim message As String = Nothing

            Try
                If sd.MetaDataRequired Then
                    If DbLoader.LoadObjectInformation(sd) Then
                        DbListObjects.SaveInWorkbook(sd.DbWorkbook)
                        With sd
                            DbNamedCells.UpdatePredefinedNames(.Worksheet, .QueryObject, .TranslatedName, .TranslatedDescription, .TranslatedComment,
                                                               .CommandText, .Connection.ExcelConnectionString, .Connection.FileName, .Connection.FullFileName)
                        End With
                    End If
                    ' HasLoadedMetaData is set even when the metadata load failed.
                    sd.HasLoadedMetaData = True
                ElseIf sd.CheckCommandTextChange() Then
                    DbListObjects.SaveInWorkbook(sd.DbWorkbook)
                End If

                ' Validation-list tables only get unique names. Other tables reload their change
                ' cache, validation lists, ID-to-name replacement and translations.
                If sd.IsValidationListObject Then
                    dbValidation.MakeValidationUniqueNames(sd)
                Else
                    DbChangeCache.Reload(sd, message)
                    dbValidation.LoadValidationLists(sd)
                    dbValidation.ReplaceIdWithNames(sd)
                    DbColumnTranslation.TranslateAndCommentColumns(sd)
                End If

                sd.LoadColumnNumbers()
                dbListEditor.ResetValidationLists(sd)
            Finally
                If screenUpdating Then ApplicationExtensions.ScreenUpdatingLogged(app, "DbDataTable.UpdateAfterExcelRefresh", screenUpdating)
            End Try

            ' The list editor and any message are shown only after screen updating is restored.
            If screenUpdating Then dbListEditor.ShowListEditor(TryCast(app.Selection, Range), sd.DbWorkbook, sd)
            If Not String.IsNullOrEmpty(message) AndAlso sd.Application.DisplayAlerts Then
                MsgBox(message, MsgBoxStyle.Exclamation)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows the message whatever the DisplayAlerts setting.
    ''' </summary>
    Friend Shared Function CheckAndSaveChanges(sd As DbListObject) As Boolean
        Dim message As String = Nothing
        Dim result As Boolean = CheckAndSaveChanges(sd, message)
        If Not String.IsNullOrEmpty(message) Then
            MsgBox(message, MsgBoxStyle.Exclamation, "SaveToDB Save Changes")
        End If
        Return result
    End Function

    Friend Shared Function CheckAndSaveChanges(sd As DbListObject, ByRef message As String) As Boolean
        ' True means the caller may continue. That is the case when there is no table, the add-in
        ' is disabled for the workbook, or nothing has changed.
        If sd Is Nothing OrElse Not AddInGlobal.AddInEnabled(sd.Workbook) OrElse Not sd.HasChanges() Then Return True

        ' Yes saves without reloading, No returns True and keeps the edits unsaved, and Cancel
        ' returns False.
        Select Case MsgBox(LocalizationManager.GetString("Do you want to save the changes you made to" & "\r\n" &
              "'{0}'?", sd.ConnectedObject.TranslatedName), MsgBoxStyle.Exclamation Or MsgBoxStyle.YesNoCancel)
            Case MsgBoxResult.Cancel
                Return False
            Case MsgBoxResult.No
                Return True
        End Select
        Return SaveChanges(sd, False, False, message)
    End Function

    Friend Shared Function SaveChanges(sd As DbListObject, reload As Boolean, byMerge As Boolean) As Boolean
        If sd Is Nothing Then Return False

        Dim message As String = Nothing
        Dim result As Boolean = SaveChanges(sd, reload, byMerge, message)
        If Not String.IsNullOrEmpty(message) Then
            MsgBox(message, MsgBoxStyle.Exclamation, "SaveToDB Save Changes")
        End If
        Return result
    End Function

    ''' <summary>
    ''' Saves with the sheet's context values, then optionally reloads. A merge save always reloads.
    ''' Otherwise it reloads when the cache is unused or the server is not an SQL database, and the
    ''' object is either not saved by merge or is a database object. The reload's result is ignored
    ''' and may overwrite message.
    ''' </summary>
    Friend Shared Function SaveChanges(sd As DbListObject, reload As Boolean, byMerge As Boolean, ByRef message As String) As Boolean
        If sd Is Nothing Then Return False

        Dim app As Application = sd.Application
        Dim screenUpdating As Boolean = app.ScreenUpdating
        If screenUpdating Then ApplicationExtensions.ScreenUpdatingLogged(app, "DbDataTable.SaveChanges", False)
        Try
            Dim arguments As IDictionary(Of String, Object) = DbNamedCells.GetContextValues(sd.Worksheet)
            If Not sd.SaveChanges(arguments, byMerge) Then
                message = DbLoader.LastMessage()
                Return False
            End If
            If reload Then
                If sd.IsSaveToDbTable Then
                    If byMerge Then
                        ReloadQuery(sd, False, False, message)
                    ElseIf Not DbCache.CacheUsed(sd.Workbook) OrElse Not sd.ConnectedObject.Connection.Provider.Server.IsSqlDB Then
                        If Not sd.ConnectedObject.IsSavedByMerge OrElse sd.ObjectType.IsDb Then
                            ReloadQuery(sd, False, False, message)
                        End If
                    End If
                End If
            End If
            Return True
        Catch ex As COMException
            message = ex.Message
            Return False
        Finally
            If screenUpdating Then ApplicationExtensions.ScreenUpdatingLogged(app, "DbDataTable.SaveChanges", screenUpdating)
        End Try
    End Function

    ''' <summary>
    ''' Shows the SQL that saving would run. A Nothing table or an empty command gives the "no
    ''' changes" notice instead.
    ''' </summary>
    Friend Shared Sub ShowSaveChangesSQL(sd As DbListObject, byMerge As Boolean)
        Dim command As String = Nothing
        Try
            If sd IsNot Nothing Then
                Dim arguments As IDictionary(Of String, Object) = DbNamedCells.GetContextValues(sd.Worksheet)
                command = sd.GetSaveChangesSQL(arguments, byMerge)
            End If
        Catch ex As COMException
            MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation, "SaveToDB Save Changes")
            Return
        End Try

        If String.IsNullOrEmpty(command) Then
            MsgBox(LocalizationManager.GetString("There are no changes in the table."), MsgBoxStyle.Information)
        Else
            ' The dialog is disposed in Finally even if showing it throws.
            Dim htmlForm As New FormHtml()
            Try
                htmlForm.Text = LocalizationManager.GetString("Save Change SQL")
                htmlForm.DetectTextFormat = False
                htmlForm.HtmlText = command
                htmlForm.ShowDialog()
            Finally
                htmlForm.Dispose()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Edits covering more than 20 cells do not trigger reloads. When validation or the save prompt
    ''' rejects a change, the edit is undone with events off, so the undo does not start this
    ''' handler again.
    ''' </summary>
    Friend Shared Function ReloadParameterQueries(target As Range, values As IDictionary(Of String, Object)) As Boolean
        If target.Cells.Count > 20 Then
            Return False
        End If

        Dim ws As Worksheet = target.Worksheet
        Dim isUndo As Boolean = False
        Dim result As Boolean = ReloadParameterQueries(ws, values, isUndo)

        If isUndo Then
            Dim app As Application = ws.Application
            Dim enableEvents As Boolean = app.EnableEvents
            If enableEvents Then app.EnableEvents = False
            Try
                app.Undo()
            Finally
                If enableEvents Then app.EnableEvents = enableEvents
            End Try
            Return False
        End If

        Return result
    End Function

    Friend Shared Function ReloadParameterQueries(ws As Worksheet, values As IDictionary(Of String, Object), ByRef isUndo As Boolean) As Boolean
        Dim message As String = Nothing
        Dim result As Boolean = ReloadParameterQueries(ws, values, isUndo, message)
        If Not String.IsNullOrEmpty(message) Then
            MsgBox(message, MsgBoxStyle.Exclamation)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Changed values become parameters for every table on the sheet that already has them as
    ''' command values. All tables are validated and offered a save first, then their values are set
    ''' and their names queued. Only the outermost call runs the reload loop.
    ''' </summary>
    Friend Shared Function ReloadParameterQueries(ws As Worksheet, values As IDictionary(Of String, Object),
                                                  ByRef isUndo As Boolean, ByRef message As String) As Boolean
        ' Args can contain the parameters that are not in the query. 
        ' NamedCells contains only the parameters and fields in the query.

        Dim sdList As New List(Of DbListObject)
        ' Named-cell addresses are read at most once per call, on first need.
        Dim currentCells As IDictionary(Of String, String) = Nothing
        Dim currentCell As String = Nothing
        Dim argCell As String = Nothing

        For Each sd As DbListObject In DbListObjects.GetListObjects(ws)
            Dim fieldPrefix As String = "field_" & sd.Name & "_"
            Dim hasParameter As Boolean = False
            For Each key As String In values.Keys
                Dim paramValue As Object = Nothing
                If sd.CommandValues.TryGetValue(key, paramValue) Then
                    hasParameter = True
                    If currentCells Is Nothing Then
                        currentCells = DbNamedCells.GetNamedCellAddresses(ws)
                    End If
                    ' If the named cell for the key is the same cell as the table's own "field_"
                    ' name, the change came from that table's field cell, so the table is skipped.
                    ' Exit For also stops the check of its other keys. For example, table Orders
                    ' and key Year are skipped when "Year" and "field_Orders_Year" share an
                    ' address.
                    If currentCells.TryGetValue(key, currentCell) AndAlso currentCells.TryGetValue(fieldPrefix & key, argCell) AndAlso
                            String.Equals(currentCell, argCell, StringComparison.Ordinal) Then
                        hasParameter = False
                        Exit For
                    End If

                    If hasParameter Then
                        Dim pi As DbParameterInfo = sd.GetParameterByName(key)
                        Dim value As Object = values.Item(key)
                        If pi IsNot Nothing Then
                            ' A value with the wrong data type or outside the parameter's value
                            ' list stops the whole call, asking for an undo.
                            If Not pi.CheckValue(value) Then
                                isUndo = True
                                message = LocalizationManager.GetString("The '{0}' parameter has the {1} datatype.", pi.Name, pi.DataType)
                                Return False
                            End If
                            If Not pi.CheckListValue(value) Then
                                isUndo = True
                                message = LocalizationManager.GetString("The value is not in the '{0}' parameter value list.", pi.Name)
                                Return False
                            End If
                        End If
                    End If
                End If
            Next
            If hasParameter Then
                ' Tables with unsaved edits are offered a save. Cancel becomes a "Canceled"
                ' message and an undo.
                If Not CheckAndSaveChanges(sd, message) Then
                    If String.IsNullOrEmpty(message) Then
                        message = LocalizationManager.GetString("Canceled")
                    End If
                    isUndo = True
                    Return False
                End If
                sdList.Add(sd)
            End If
        Next

        ' No affected tables means no values are changed and nothing is queued.
        If sdList.Count = 0 Then Return False
        ' Only a call that finds the queue empty runs the reload loop. A call arriving during a
        ' reload just sets values and enqueues names, then returns False.
        Dim commitCreateDataTableEvent As Boolean = (ObjectsToReload.Count = 0)

        For Each sd As DbListObject In sdList
            For Each key As String In values.Keys
                Dim paramValue As Object = Nothing
                If sd.CommandValues.TryGetValue(key, paramValue) Then
                    sd(key) = values.Item(key)
                End If
            Next

            ' A name already queued is not added twice, so each table reloads once per round.
            If ObjectsToReload.IndexOf(sd.Name) < 0 Then
                ObjectsToReload.Add(sd.Name)
            End If
        Next

        If Not commitCreateDataTableEvent Then Return False

        Dim parentWorkbook As Workbook = CType(ws.Parent, Workbook)
        ' The head of the queue is looked up by name in the workbook and reloaded. It is removed
        ' in Finally even when the reload throws. A failed reload ends the loop and returns True
        ' with the remaining names still queued.
        Do While ObjectsToReload.Count > 0
            Try
                Dim sd As DbListObject = DbListObjects.GetDbListObjectByName(parentWorkbook, ObjectsToReload.Item(0))
                If sd IsNot Nothing AndAlso Not ReloadQuery(sd, False, False, message) Then
                    Return True
                End If
            Finally
                ObjectsToReload.RemoveAt(0)
            End Try
        Loop
        Return True
    End Function

End Class
End Namespace
