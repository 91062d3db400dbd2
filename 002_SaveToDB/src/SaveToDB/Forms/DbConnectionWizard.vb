' Runs the connection wizard for the active Excel sheet in several modes: publishing a table,
' mapping column changes, changing source files or connections, enabling the add-in, and inserting
' tables or pivot tables. RunConnectionWizard finds the target ListObject and DbListObject. It
' fills a DbConnectedObjectInfo either from that object or through FindConnectionData, then loads
' it into FormConnect and shows the dialog. Some modes handle the dialog result right away. The
' rest copy the result back and pass it to FinishWizard. FinishWizard updates an existing object
' in place, publishes to a new sheet, or inserts a new object at a cell chosen by SelectCell.
' SelectCell tries an automatic location first, then prompts through SelectRange, and
' AdjustInsertCell snaps the chosen cell.
Imports System.ComponentModel
Imports System.Runtime.InteropServices

Imports Microsoft.Office.Interop.Excel
Imports Galtario.Data
Imports Galtario.Core
Imports Galtario.ConnectionWizard

Namespace SaveToDB.Forms
''' <summary>
''' Holds only shared members; the private constructor means the class is never instantiated.
''' </summary>
Public NotInheritable Class DbConnectionWizard
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns True only when the wizard finished an action; returns False on cancel, failed
    ''' pre-checks, a caught exception, or DisableAddInDialog. The InsertTable and InsertPivotTable
    ''' modes have no pre-checks, and neither do modes absent from the first Select.
    ''' </summary>
    Friend Shared Function RunConnectionWizard(ByVal app As Microsoft.Office.Interop.Excel.Application, ByVal dialogMode As ConnectDialogMode) As Boolean
        Dim ws As Worksheet = DirectCast(app.ActiveSheet, Worksheet)
        Dim wb As Workbook = DirectCast(ws.Parent, Workbook)
        ' sd is the sheet's active database object, while lo is the table under the active cell,
        ' or Nothing when the active cell is outside a table.
        Dim sd As DbListObject = DbListObjects.GetActiveDbListObject(ws)
        Dim lo As ListObject = app.ActiveCell.ListObject
        Select Case dialogMode
            Case ConnectDialogMode.PublishTable
                ' For publishing, the fallbacks are tried in order: the table under the active
                ' cell, then sd's table when sd is not a pivot table, then the only table on the
                ' sheet.
                If lo Is Nothing Then
                    If sd IsNot Nothing AndAlso Not sd.IsPivotTable Then
                        lo = sd.ListObject
                    ElseIf ws.ListObjects.Count = 1 Then
                        lo = ws.ListObjects(1)
                    End If
                End If
                If lo Is Nothing Then
                    ' AddString is passed the short key together with a longer text that tells the
                    ' user how to create a table; GetString below then looks up the same key.
                    LocalizationManager.AddString("Select a cell of a table to publish.", "Select a cell of an Excel table to publish.\r\n\r\nTo make an Excel table:\r\n1. Select a region.\r\n2. Select the Insert tab.\r\n3. Click the Table button at the Tables group.")
                    MsgBox(LocalizationManager.GetString("Select a cell of a table to publish."), MsgBoxStyle.Information)
                    Return False

                ElseIf lo.DataBodyRange Is Nothing Then
                    MsgBox(LocalizationManager.GetString("The table has no data to publish"), MsgBoxStyle.Information)
                    Return False
                End If
            Case ConnectDialogMode.ColumnChanges
                ' An active-cell table takes priority: sd is re-resolved from that table and
                ' replaces the sheet's active object.
                If lo IsNot Nothing Then
                    sd = DbListObjects.GetDbListObject(lo)
                ElseIf sd IsNot Nothing AndAlso Not sd.IsPivotTable Then
                    lo = sd.ListObject
                ElseIf ws.ListObjects.Count = 1 Then
                    lo = ws.ListObjects(1)
                    sd = DbListObjects.GetDbListObject(lo)
                End If
                If lo Is Nothing Then
                    MsgBox(LocalizationManager.GetString("Select a cell of a table."), MsgBoxStyle.Information)
                    Return False
                End If
            Case ConnectDialogMode.ChangeSourceFile
                ' Changing the source file requires at least one database query table in the
                ' workbook.
                If Not DbExcelObjectTools.HasDatabaseQueryTables(wb) Then
                    MsgBox(LocalizationManager.GetString("There are no tables in the active workbook to change connection strings."), MsgBoxStyle.Information)
                    Return False
                End If
                If sd IsNot Nothing Then
                    ' This mode works on the object that sd is connected to, not on sd itself.
                    sd = sd.ConnectedObject
                End If

            Case ConnectDialogMode.InsertTable
            Case ConnectDialogMode.InsertPivotTable
        End Select

        ' Run the Connection Wizard

        Dim wbx As DbWorkbook = DbApplication.GetDbWorkbook(wb)
        Dim address As String = Nothing
        Dim connectedInfo As New DbConnectedObjectInfo(wbx)
        ' An existing object supplies the starting connection. Otherwise FindConnectionData builds
        ' one and may also set address, which later becomes the default insert location in
        ' SelectCell.
        If sd IsNot Nothing Then
            connectedInfo.CopyFromConnectedObject(sd, False)
        Else
            FindConnectionData(ws, connectedInfo, address)
        End If

        Dim wizard As New ConnectionWizardHelper
        wizard.Workbook = wb

        Dim formConnect As FormConnect = New FormConnect()
        Try
            formConnect.DialogMode = dialogMode

            ' Excel's Windows collection is 1-based. The form appears in the taskbar when any
            ' window other than the first is visible; for example, with two windows and the second
            ' visible, ShowInTaskbar becomes True.
            Dim nInspt As Integer = app.Windows.Count
            For i As Integer = 1 To nInspt
                If app.Windows(i).Visible AndAlso i <> 1 Then
                    formConnect.ShowInTaskbar = True
                    Exit For
                End If
            Next i

            With formConnect.ConnectionData
                .Factory = DbObjectFactory.GetObjectFactory
                .Helper = wizard
                .DataCultureInfo = wbx.DataCultureInfo
                .EnableAddIn = AddInGlobal.AddInEnabled(wb)
                .InitialDirectory = wb.Path
                .GenerateSingleLineSQL = AppReg.DbRegistry.GenerateSingleLineSQL

                ' Prepare the current sheet connection string and the command type

                .Connection.AllowChangeSqlOleDbToNet = False
                ' The connection string is assigned after OLE DB to .NET switching is disabled.
                .Connection.ExcelConnectionString = connectedInfo.Connection.ExcelConnectionString

                .ObjectInfo.CopyFromObjectInfo(connectedInfo)
                .QueryList = connectedInfo.QueryList
                .QueryLocked = connectedInfo.QueryLocked

                ' For HTTP and OData objects, ObjectCode holds the URL, so it is copied only when
                ' it is not empty.
                If connectedInfo.ObjectType.IsHttp OrElse connectedInfo.ObjectType.IsOData Then
                    If Not String.IsNullOrEmpty(connectedInfo.ObjectCode) Then
                        .Url = connectedInfo.ObjectCode
                    End If
                End If

                Select Case dialogMode
                    Case ConnectDialogMode.PublishTable
                        ' A wait cursor is shown while the data body values are read and the
                        ' columns are analysed; Finally restores the cursor even if one of these
                        ' steps throws.
                        app.Cursor = XlMousePointer.xlWait
                        Try
                            .SetPublishData(lo.DataBodyRange.GetRangeValueArray)
                            PublishTable.Load(lo, .ColumnInfoList)
                        Finally
                            app.Cursor = XlMousePointer.xlDefault
                        End Try
                    Case ConnectDialogMode.ColumnChanges
                        .SetPublishData(lo.DataBodyRange.GetRangeValueArray)
                        ' A merge target saved on sd by an earlier ColumnChanges run replaces the
                        ' connection and object. ObjectCode is cleared so that only the type,
                        ' schema and name describe the target.
                        .SetFieldColumns(DbChangeCache.GetFieldColumns(sd, lo.HeaderRowRange))
                        If sd IsNot Nothing AndAlso Not String.IsNullOrEmpty(sd.MergeConnectionString) Then
                            .Connection.ExcelConnectionString = sd.MergeConnectionString
                            .ObjectInfo.ObjectType.TypeName = sd.MergeObjectTypeName
                            .ObjectInfo.ObjectSchema = sd.MergeObjectSchema
                            .ObjectInfo.ObjectName = sd.MergeObjectName
                            .ObjectInfo.ObjectCode = Nothing
                        End If
                End Select
            End With

            AppReg.DbRegFunctions.SaveRegIniFile()

            ' Run the Connection Wizard DIALOG
            Try
                ' Any result other than OK cancels the wizard. Exceptions raised while the dialog
                ' runs are shown to the user and also return False.
                If formConnect.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then
                    Return False
                End If
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "SaveToDB Connection Wizard")
                Return False
            End Try

            With formConnect.ConnectionData
                Select Case dialogMode
                    Case ConnectDialogMode.ChangeSourceFile
                        DbListObjects.SaveInWorkbook(wb)
                        Return True

                    ' DisableAddInDialog clears the loader cache and still returns False, even
                    ' after OK.
                    Case ConnectDialogMode.DisableAddInDialog
                        DbLoader.ClearCache()
                        Return False

                    Case ConnectDialogMode.EnableAddInDialog
                        DbLoader.ClearCache()
                        ' A relative file name is replaced by its full path before the
                        ' configuration workbook is created from it.
                        If Not String.IsNullOrEmpty(.Connection.FileName) Then
                            .Connection.FileName = .Connection.FullFileName
                        End If
                        MakeWorkbook.CreateConfigurationWorkbook(app, .Connection, .SheetObjectInfoList, .DataCultureInfo)
                        Return True

                    Case ConnectDialogMode.PublishTable
                        ' Forcing EnableAddIn makes the check below insert the hidden add-in
                        ' sheets when the workbook does not have them yet.
                        .EnableAddIn = True

                    Case ConnectDialogMode.ColumnChanges
                        ' Field mappings are saved to the database only when the add-in is enabled
                        ' for the workbook. The merge target is always stored on sd and written
                        ' back to the workbook.
                        If AddInGlobal.AddInEnabled(wb) Then
                            DbSaver.SaveFields(sd.Workbook, .Connection, .ObjectInfo.ObjectSchema, .ObjectInfo.ObjectName, .Fields)
                        End If
                        sd.MergeConnectionString = .Connection.ExcelConnectionString
                        sd.MergeObjectTypeName = .ObjectInfo.ObjectType.TypeName
                        sd.MergeObjectSchema = .ObjectInfo.ObjectSchema
                        sd.MergeObjectName = .ObjectInfo.ObjectName
                        DbListObjects.SaveInWorkbook(sd.DbWorkbook)
                        Return True
                End Select

                ' Example: AddInEnabled is False and EnableAddIn is True, so Not (False OrElse
                ' False) is True, and the add-in sheets are inserted and hidden.
                If Not (AddInGlobal.AddInEnabled(wb) OrElse Not .EnableAddIn) Then
                    DbSheets.Insert(wb)
                    DbSheets.Show(wb) = False
                End If

                ' The dialog results are copied back into connectedInfo, which keeps the workbook
                ' it was built with.
                connectedInfo.Connection.ExcelConnectionString = .Connection.ExcelConnectionString
                connectedInfo.Connection.AuthData = .Connection.AuthData

                connectedInfo.CopyFromObjectInfo(.ObjectInfo)
                connectedInfo.QueryList = .QueryList
                connectedInfo.QueryLocked = .QueryLocked

                ' The remaining modes (ChangeConnection, ChangeQuery, the two insert modes and
                ' PublishTable) finish in FinishWizard.
                Return FinishWizard(dialogMode, ws, address, sd, lo, connectedInfo, .ObjectInfoList, .ColumnInfoList)
            End With
        Catch ex As COMException
            MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation, "SaveToDB Connection Wizard")
            Return False
        Finally
            formConnect.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Applies a completed wizard result. An existing object is updated in place, a new table or
    ''' pivot table is inserted, or a published table is created on a new sheet. Returns False when
    ''' the user cancels a later step or object information fails to load.
    ''' </summary>
    Private Shared Function FinishWizard(ByVal dialogMode As ConnectDialogMode, ByVal ws As Worksheet, ByVal address As String, ByVal sd As DbListObject, ByVal lo As ListObject, ByVal connectedInfo As DbConnectedObjectInfo, ByVal objectInfoList As BindingList(Of IDbObjectInfo), ByVal columnInfoList As BindingList(Of DbPublishColumnInfo)) As Boolean
        Dim app As Microsoft.Office.Interop.Excel.Application = ws.Application
        Dim wb As Workbook = DirectCast(ws.Parent, Workbook)

        ' A ChangeQuery that points to a different schema, name, type or code becomes an insert of
        ' a new object of the same kind as sd, table or pivot table.
        If dialogMode = ConnectDialogMode.ChangeQuery AndAlso Not DbObjectInfo.EqualSchemaNameTypeCode(sd, connectedInfo) Then
            If sd.IsPivotTable Then
                dialogMode = ConnectDialogMode.InsertPivotTable
            Else
                dialogMode = ConnectDialogMode.InsertTable
            End If
        End If

        Select Case dialogMode
            ' Both modes update sd in place and then reload its data.
            Case ConnectDialogMode.ChangeConnection, ConnectDialogMode.ChangeQuery
                sd.ChangeConnection(connectedInfo.Connection)
                ' For complex selects the query list, lock flag and command text are left
                ' unchanged; only the connection is replaced.
                If Not sd.ObjectType.IsDbComplexSelect Then
                    sd.QueryList = connectedInfo.QueryList
                    sd.QueryLocked = connectedInfo.QueryLocked
                    If sd.HasDatabaseQueryTable AndAlso sd.ListObject IsNot Nothing Then
                        Dim qt As QueryTable = sd.ListObject.QueryTable
                        ' The query table of a changed object is switched to row numbers if they
                        ' are off.
                        If qt IsNot Nothing AndAlso Not qt.RowNumbers Then
                            qt.RowNumbers = True
                        End If
                    End If

                    ' The command text is rebuilt from the new object. Custom-code objects then
                    ' take their code from the wizard.
                    sd.ResetCommandText()
                    If sd.ObjectType.IsDbCustomCode Then
                        sd.ObjectCode = connectedInfo.ObjectCode
                    End If
                End If
                ' The object list is refreshed only when the data reload succeeded and the query
                ' list is not locked.
                If DbDataTable.ReloadQuery(sd, True, False) AndAlso Not sd.QueryLocked Then
                    DbQueryList.ReloadQueryList(sd.Workbook, sd.Connection, sd.QueryList)
                End If
                Return True

            Case ConnectDialogMode.InsertTable, ConnectDialogMode.InsertPivotTable
                ' Insertion first loads object information and the last-used parameters. If the
                ' user cancels the parameter dialog, nothing is inserted.
                DbLoader.LoadObjectInformation(connectedInfo)
                connectedInfo.LoadLastParameters()
                If Not connectedInfo.EditParameters(True) Then
                    Return False
                End If

                ' A Nothing result means the user cancelled the location prompt.
                Dim rng As Microsoft.Office.Interop.Excel.Range = SelectCell(dialogMode, ws, address, connectedInfo)
                If rng Is Nothing Then
                    Return False
                End If
                If dialogMode = ConnectDialogMode.InsertPivotTable Then
                    connectedInfo.TableType = DbConnectedObjectInfo.ExcelTableType.PivotTable
                Else
                    connectedInfo.TableType = DbConnectedObjectInfo.ExcelTableType.Table
                End If

                With connectedInfo
                    ' The last connection is always saved. The object list is saved only when the
                    ' query list is unlocked.
                    DbSaver.SaveLastConnection(wb, .Connection, .QueryList)
                    If Not .QueryLocked Then
                        DbSaver.SaveObjects(wb, .Connection, .QueryList, objectInfoList)
                    End If

                    Dim wbx As DbWorkbook = DbApplication.GetDbWorkbook(wb)
                    wbx.SaveWorkbookOptions()

                    DbQueryList.ReloadObjectList(wb, .Connection, .QueryList, objectInfoList)
                End With

                ' After the insert, control leaves the Select and the function returns True.
                DbDataTable.InsertListObjectFromConnectDialog(rng.Worksheet, rng.Address, connectedInfo)

            Case ConnectDialogMode.PublishTable
                ' The published table goes on a new worksheet added after the current one, and ws
                ' refers to that new sheet from here on.
                ws = DirectCast(DirectCast(ws.Parent, Workbook).Sheets.Add(, ws, , XlSheetType.xlWorksheet), Worksheet)
                ws.Activate()
                DbSaver.SaveLastConnection(wb, connectedInfo.Connection, connectedInfo.QueryList)
                If Not DbLoader.LoadObjectInformation(connectedInfo) Then
                    DbLoader.ShowLastMessage()
                    Return False
                End If

                Dim loOld As ListObject = lo
                ' The insert address comes from the source table's top-left cell. When the source
                ' has no row numbers and does not start in column A, the address moves one column
                ' left; for example, a source starting at C5 gives B5 on the new sheet.
                Dim cell As Microsoft.Office.Interop.Excel.Range = lo.Range.Cells(1, 1)
                If Not lo.HasRowNumbers AndAlso cell.Column > 1 Then
                    cell = ws.Cells(cell.Row, cell.Column - 1)
                End If
                address = cell.Address
                DbDataTable.InsertListObjectFromConnectDialog(ws, address, connectedInfo)

                ' The new ListObject is found by address. If none is found, the formatting and the
                ' message are skipped, but True is still returned.
                lo = ws.Range(address).ListObject
                If lo IsNot Nothing Then
                    ' Format the created ListObject
                    sd = DbListObjects.GetDbListObject(lo)
                    ' Screen updating is turned off only if it was on. Finally restores the saved
                    ' state even if formatting throws.
                    Dim flagScreenUpdating As Boolean = app.ScreenUpdating
                    If flagScreenUpdating Then
                        app.ScreenUpdatingLogged("RunConnectionWizard", False)
                    End If
                    Try
                        PublishTable.FormatNewListObject(loOld, lo, sd.QueryObject, columnInfoList)
                    Finally
                        app.ScreenUpdatingLogged("RunConnectionWizard", flagScreenUpdating)
                    End Try
                    MsgBox(LocalizationManager.GetString("Congratulations!\r\nThe data is published to the database\r\nand you can use this new table to edit the data."), MsgBoxStyle.Information)
                End If
                Return True
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Fills connectedInfo when no database object is active. startAddress is ByRef and may receive
    ''' a location read from named cells.
    ''' </summary>
    Private Shared Sub FindConnectionData(ByVal ws As Worksheet, ByVal connectedInfo As DbConnectedObjectInfo, ByRef startAddress As String)
        With connectedInfo
            ' Starts from the workbook's last saved connection; a saved user name triggers a
            ' password lookup.
            DbSaver.LoadLastConnection(.Workbook, .Connection, .QueryList)

            If Not String.IsNullOrEmpty(.Connection.UserName) Then
                DbExcelObjectTools.FindUserPassword(.Workbook, .Connection)
            End If
            ' When the database credentials are incomplete, the sources are tried in order: any
            ' database object on the sheet, then named cells, then, if server credentials are
            ' still incomplete, the first pivot table.
            If Not .Connection.IsDatabaseCredentialsOk Then
                Dim db As DbListObject = DbListObjects.GetAnyListObject(ws)
                If db IsNot Nothing Then
                    .CopyFromConnectedObject(db, True)
                Else
                    DbExcelObjectTools.LoadObjectDataFromNamedCells(ws, connectedInfo, startAddress)

                    If Not .Connection.IsServerCredentialsOk Then
                        DbExcelObjectTools.FindFirstPivotConnectionData(ws, connectedInfo)
                    End If
                End If
            End If

            ' When IsSaveToDB is False for the provider's server, the connection is reset to SQL
            ' Server through OLE DB on the local server "." with integrated security and no
            ' database, and the query list is unlocked.
            If Not .Connection.Provider.Server.IsSaveToDB Then
                .Connection.Provider = DbProviders.SqlServerOleDbProvider
                .Connection.Server = "."
                .Connection.Database = Nothing
                .Connection.IntegratedSecurity = True
                .QueryLocked = False
            End If
        End With
    End Sub

    ' Select a location for InsertTable and InsertPivotTable
    Private Shared Function SelectCell(ByVal dialogMode As ConnectDialogMode, ByVal ws As Worksheet, ByVal address As String, ByVal connectedInfo As DbConnectedObjectInfo) As Microsoft.Office.Interop.Excel.Range
        ' Objects near the active cell are checked only when no start address is known. Otherwise,
        ' or when no match is found, the three-argument overload chooses the location.
        If String.IsNullOrEmpty(address) Then
            Dim app As Microsoft.Office.Interop.Excel.Application = ws.Application
            Dim rng As Microsoft.Office.Interop.Excel.Range = app.ActiveCell
            Select Case dialogMode
                Case ConnectDialogMode.InsertTable
                    ' - Use the table of the active cell
                    Dim lo As ListObject = rng.ListObject
                    If lo IsNot Nothing Then
                        ' Inserting into an existing table replaces it in place, starting at its
                        ' top-left cell.
                        rng = lo.Range.Cells(1, 1)
                        Return rng
                    End If

                    ' - Use the active table of the same object
                    Dim sd As DbListObject = DbListObjects.GetActiveDbListObject(ws)
                    ' The active object is reused only if its type, table or pivot table, matches
                    ' the mode and it refers to the same schema, name and type as the new object.
                    If sd IsNot Nothing AndAlso sd.TableType = DbConnectedObjectInfo.ExcelTableType.Table AndAlso DbObjectInfo.EqualSchemaNameType(connectedInfo, sd) Then
                        rng = sd.Range.Cells(1, 1)
                        Return rng
                    End If

                Case ConnectDialogMode.InsertPivotTable
                    ' - Use the pivot table of the active cell
                    Dim pt As PivotTable = rng.GetPivotTable()
                    If pt IsNot Nothing Then
                        ' TableRange2 includes the page fields, so the returned cell is the
                        ' top-left of the whole pivot table.
                        rng = pt.TableRange2.Cells(1, 1)
                        Return rng
                    End If

                    ' - Use the active pivot table of the same object
                    Dim sd As DbListObject = DbListObjects.GetActiveDbListObject(ws)
                    If sd IsNot Nothing AndAlso sd.TableType = DbConnectedObjectInfo.ExcelTableType.PivotTable AndAlso DbObjectInfo.EqualSchemaNameType(connectedInfo, sd) Then
                        rng = sd.Range.Cells(1, 1)
                        Return rng
                    End If
            End Select
        End If

        Return SelectCell(dialogMode, ws, address)
    End Function

    ''' <summary>
    ''' Picks a location for a new table or pivot table, first automatically and then by prompting
    ''' in a loop. Returns Nothing only when the user cancels.
    ''' </summary>
    Private Shared Function SelectCell(ByVal dialogMode As ConnectDialogMode, ByVal ws As Worksheet, ByVal address As String) As Microsoft.Office.Interop.Excel.Range
        ' Select a location for a table
        Dim app As Microsoft.Office.Interop.Excel.Application = ws.Application
        Dim cell As Microsoft.Office.Interop.Excel.Range = Nothing
        If String.IsNullOrEmpty(address) Then
            ' - Insert a table if there is only one table in the sheet
            cell = app.ActiveCell
            address = cell.Address
            Dim lo As ListObject = cell.ListObject
            Dim pt As PivotTable = cell.GetPivotTable()
            ' A table under the active cell is reused in table mode. In pivot mode, a cell inside
            ' a table, or inside a pivot table in table mode, is not accepted, so the user is
            ' prompted.
            If lo IsNot Nothing AndAlso dialogMode = ConnectDialogMode.InsertTable Then
                cell = lo.Range.Cells(1, 1)
            ElseIf lo IsNot Nothing Then
                cell = Nothing
            ElseIf pt IsNot Nothing AndAlso dialogMode = ConnectDialogMode.InsertPivotTable Then
                cell = pt.TableRange1.Cells(1, 1)
            ElseIf pt IsNot Nothing Then
                cell = Nothing
            Else
                Dim pts As PivotTables = CType(ws.PivotTables(), PivotTables)
                ' With exactly one table and no pivot tables, a cell above or to the left of the
                ' table snaps to its top-left. For example, with the table at A5:C10, B2 passes
                ' the test because 2 < 5 and 2 <= 1 + 3, so the result is A5.
                If ws.ListObjects.Count = 1 AndAlso pts.Count = 0 Then
                    lo = ws.ListObjects.Item(1)
                    Dim rng As Microsoft.Office.Interop.Excel.Range = lo.Range
                    If cell.Row < rng.Row AndAlso cell.Column <= rng.Column + rng.Columns.Count Then
                        cell = rng.Cells(1, 1)
                    ElseIf cell.Column < rng.Column AndAlso cell.Row <= rng.Row + rng.Rows.Count Then
                        cell = rng.Cells(1, 1)
                    Else
                        lo = Nothing
                        cell = Nothing
                    End If
                ElseIf pts.Count = 1 Then
                    pt = pts.Item(1)
                    Dim rng As Microsoft.Office.Interop.Excel.Range = pt.TableRange2
                    If cell.Row < rng.Row AndAlso cell.Column <= rng.Column + rng.Columns.Count Then
                        cell = rng.Cells(1, 1)
                    ElseIf cell.Column < rng.Column AndAlso cell.Row <= rng.Row + rng.Rows.Count Then
                        cell = rng.Cells(1, 1)
                    Else
                        pt = Nothing
                        cell = Nothing
                    End If
                Else
                    cell = Nothing
                End If
            End If
            ' When no automatic location is found, address keeps the active cell's address as the
            ' default for the prompt.
            If cell IsNot Nothing Then
                address = cell.Address
            End If
        End If

        ' The prompt repeats until the user picks an acceptable cell or cancels.
        While cell Is Nothing
            ' - Manual selection
            cell = SelectRange(ws, address)
            If cell Is Nothing Then
                Return Nothing
            End If

            ' . Check the worksheet
            If cell.Worksheet.Name <> ws.Name Then
                ws = cell.Worksheet
                ws.Activate()
            End If

            address = cell.Address
            Dim lo As ListObject = cell.ListObject
            Dim pt As PivotTable = cell.GetPivotTable()
            If lo IsNot Nothing AndAlso dialogMode = ConnectDialogMode.InsertTable Then
                cell = lo.Range.Cells(1, 1)
            ElseIf lo IsNot Nothing Then
                MsgBox(LocalizationManager.GetString("Select a cell outside of a table."), MsgBoxStyle.Information)
                cell = Nothing
            ElseIf pt IsNot Nothing AndAlso dialogMode = ConnectDialogMode.InsertPivotTable Then
                cell = pt.TableRange1.Cells(1, 1)
            ElseIf pt IsNot Nothing Then
                MsgBox(LocalizationManager.GetString("Select a cell outside of a pivot table."), MsgBoxStyle.Information)
                cell = Nothing
            Else
                ' - Check whether the selection intersects with existing tables
                Dim intersectTable As Boolean = False
                ' A cell is rejected if it lies above or to the left of the top-left corner of any
                ' table or pivot table. For example, with a table at D10, A20 is rejected because
                ' column 1 < 4.
                For Each lox As ListObject In ws.ListObjects
                    Dim rng As Microsoft.Office.Interop.Excel.Range = lox.Range
                    If cell.Row < rng.Row Then
                        intersectTable = True
                        Exit For
                    ElseIf cell.Column < rng.Column Then
                        intersectTable = True
                        Exit For
                    End If
                Next lox
                Dim pts As PivotTables = CType(ws.PivotTables(), PivotTables)
                For Each ptx As PivotTable In pts
                    Dim rng As Microsoft.Office.Interop.Excel.Range = ptx.TableRange2
                    If cell.Row < rng.Row Then
                        intersectTable = True
                        Exit For
                    ElseIf cell.Column < rng.Column Then
                        intersectTable = True
                        Exit For
                    End If
                Next ptx
                If intersectTable Then
                    MsgBox(LocalizationManager.GetString("A new table must not intersect with existing tables.\r\n\r\nSelect a cell below or more to the right of existing tables."), MsgBoxStyle.Exclamation)
                    cell = Nothing
                End If
            End If
        End While

        ' Even an accepted cell is passed through AdjustInsertCell for the final snap.
        cell = AdjustInsertCell(cell)
        Return cell
    End Function

    ''' <summary>
    ''' Activates the sheet of the starting cell and shows Excel's InputBox with Type 8, so the
    ''' answer is a Range. Returns Nothing when the user cancels or a sheet cannot be created.
    ''' </summary>
    Friend Shared Function SelectRange(ByVal ws As Worksheet, ByVal address As String) As Microsoft.Office.Interop.Excel.Range
        Dim app As Microsoft.Office.Interop.Excel.Application = ws.Application
        Dim cell As Microsoft.Office.Interop.Excel.Range
        If String.IsNullOrEmpty(address) Then
            ' - Start from the active cell
            cell = app.ActiveCell
            address = cell.Address
        ElseIf Not address.Contains("!") Then
            cell = ws.Range(address)
        Else
            ' select/add/show a sheet
            Dim wb As Workbook = DirectCast(ws.Parent, Workbook)
            ' The sheet name before "!" has its surrounding quotes removed; for example, "'My
            ' Sheet'!B3" gives the sheet "My Sheet" and the address "B3".
            Dim sheetName As String = address.Substring(0, address.IndexOf("!"c))
            If sheetName.StartsWith("'", StringComparison.OrdinalIgnoreCase) And sheetName.EndsWith("'", StringComparison.OrdinalIgnoreCase) Then
                sheetName = sheetName.Substring(1, sheetName.Length - 2)
            End If
            address = address.Substring(address.IndexOf("!"c) + 1)

            ' A missing sheet is created after ws and renamed. Finally reactivates ws, because
            ' adding a sheet activates the new sheet, and it runs even on the early returns.
            If Not AddInGlobal.WorksheetExists(wb, sheetName) Then
                Try
                    Dim sheet As Worksheet = DirectCast(wb.Worksheets.Add(, ws, , XlSheetType.xlWorksheet), Worksheet)
                    Try
                        sheet.Name = sheetName
                    Catch ex As COMException
                        MsgBox(LocalizationManager.GetString("A sheet renaming to {0} is failed.\r\nChange a sheet name.", sheetName), MsgBoxStyle.Exclamation)
                        Return Nothing
                    End Try
                Catch ex As COMException
                    MsgBox(LocalizationManager.GetString("A new sheet insert is failed.\r\nUnlock a workbook structure change."), MsgBoxStyle.Exclamation)
                    Return Nothing
                Finally
                    ws.Activate()
                End Try
            ElseIf DirectCast(wb.Sheets(sheetName), Worksheet).Visible <> XlSheetVisibility.xlSheetVisible Then
                DirectCast(wb.Sheets(sheetName), Worksheet).Visible = XlSheetVisibility.xlSheetVisible
            End If

            cell = DirectCast(wb.Sheets(sheetName), Worksheet).Range(address)
        End If
        If cell.Worksheet.Name <> ws.Name Then
            ws = cell.Worksheet
            ws.Activate()
        End If

        Dim rng As Object
        rng = app.InputBox(LocalizationManager.GetString("Select a cell to insert a query"), , address, , , , , 8)
        ' When the user cancels, InputBox returns a value that is not a reference, and Nothing is
        ' returned.
        If Not IsReference(rng) Then
            Return Nothing
        End If
        cell = DirectCast(rng, Microsoft.Office.Interop.Excel.Range)
        Return cell
    End Function

    ''' <summary>
    ''' Snaps an insert cell: a cell inside a table or pivot table moves to that object's top-left,
    ''' and otherwise the first cell of the given range is used. The one exception is when the
    ''' column to the left is hidden and contains the first column of a table.
    ''' </summary>
    Friend Shared Function AdjustInsertCell(ByVal cell As Microsoft.Office.Interop.Excel.Range) As Microsoft.Office.Interop.Excel.Range
        If cell.ListObject IsNot Nothing Then
            Return cell.ListObject.Range.Cells(1, 1)
        End If

        Dim ws As Worksheet = cell.Worksheet
        ' The pivot count is read once; the pivot-table lookup for the cell runs only when the
        ' sheet has pivot tables.
        Dim ptCount As Integer = CType(ws.PivotTables(), PivotTables).Count
        If ptCount > 0 Then
            Dim pt As PivotTable = cell.GetPivotTable()
            If pt IsNot Nothing Then
                Return pt.TableRange1.Cells(1, 1)
            End If
        End If

        If ws.ListObjects.Count = 0 AndAlso ptCount = 0 Then
            Return cell.Cells(1, 1)

        ElseIf cell.Column = 1 Then
            ' Left Column
            Return cell.Cells(1, 1)

        ElseIf Not DirectCast(ws.Cells(1, cell.Column - 1), Microsoft.Office.Interop.Excel.Range).EntireColumn.Hidden Then
            ' If the left column is visible then insert a table at the cell
            Return cell.Cells(1, 1)

        Else
            ' If the hidden left column crosses the first column of a table then insert a table there
            Dim app As Microsoft.Office.Interop.Excel.Application = cell.Application
            ' Example: for a cell in E7 with column D hidden and a table whose first column is D,
            ' the result is D1, in row 1 of the hidden column.
            Dim cel As Microsoft.Office.Interop.Excel.Range = ws.Cells(1, cell.Column - 1)
            For Each lo As ListObject In ws.ListObjects
                If app.Intersect(cel.EntireColumn, lo.Range.Columns(1)) IsNot Nothing Then
                    Return cel
                End If
            Next lo

            ' Insert at the original position otherwise
            Return cell.Cells(1, 1)
        End If
    End Function
End Class

End Namespace
