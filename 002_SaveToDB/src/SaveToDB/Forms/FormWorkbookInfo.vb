' Displays, for Excel's active workbook, four read-only grids: configurations, connected tables,
' database objects recorded in the workbook's stored metadata, and event handlers of its tables.
' Each grid is filled the first time its tab is chosen, in the Selecting handler. Each loader
' returns early once its grid has a DataSource, so choosing a tab again adds no duplicate rows.
' SelectedIndexChanged then resizes the form for the grid that is now visible. The Application
' property must be set before the form loads, because every loader reads its ActiveWorkbook.
Imports System.ComponentModel
Imports System.Windows.Forms
Imports Galtario.Core
Imports Galtario.Data
Imports Excel = Microsoft.Office.Interop.Excel

Namespace SaveToDB.Forms
Friend Class FormWorkbookInfo

#Region " Properties "

    ''' <summary>
    ''' Must be assigned before the form is shown: Form_Load changes its cursor and every loader
    ''' reads its ActiveWorkbook.
    ''' </summary>
    Friend Property Application() As Excel.Application

#End Region

#Region " Form Event Procedures "

    Private Sub Form_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' The Finally block puts the default cursor back even if localization or loading throws.
        Application.Cursor = Excel.XlMousePointer.xlWait
        Try
            LocalizationManager.Load(Me)

            'Load Configurations
            LoadConfigurations()

            ' The form is sized after the first grid is bound, which is the same order the tab
            ' handlers use.
            FormService.ResizeFormByDataGridView(Me, TableConfigurations)
        Finally
            Application.Cursor = Excel.XlMousePointer.xlDefault
        End Try
    End Sub

    ''' <summary>
    ''' Selecting runs before the new page is shown, so its grid is filled in time. After the first
    ''' visit, each Load method finds a DataSource and does nothing.
    ''' </summary>
    Private Sub TabControl_Selecting(ByVal sender As Object, ByVal e As System.Windows.Forms.TabControlCancelEventArgs) Handles TabControl.Selecting
        Select Case e.TabPage.Name
            Case TabPageConfigurations.Name
                LoadConfigurations()
            Case TabPageDataTables.Name
                LoadDataTables()
            Case TabPageDatabaseObjects.Name
                LoadQueryLists()
            Case TabPageEventHandlers.Name
                LoadHandlers()
        End Select
    End Sub

    ''' <summary>
    ''' This event comes after Selecting, so the grid being measured is already bound.
    ''' </summary>
    Private Sub TabControl_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TabControl.SelectedIndexChanged
        Select Case TabControl.SelectedTab.Name
            Case TabPageConfigurations.Name
                FormService.ResizeFormByDataGridView(Me, TableConfigurations)
            Case TabPageDataTables.Name
                FormService.ResizeFormByDataGridView(Me, TableDataTables)
            Case TabPageDatabaseObjects.Name
                FormService.ResizeFormByDataGridView(Me, TableDatabaseObjects)
            Case TabPageEventHandlers.Name
                FormService.ResizeFormByDataGridView(Me, TableHandlers)
        End Select
    End Sub

    ''' <summary>
    ''' Clears highlighted rows when focus leaves one of these three grids. The cast assumes every
    ''' listed sender is a DataGridView.
    ''' </summary>
    Private Sub DataGridView_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles TableDataTables.Leave, _
                                                                        TableDatabaseObjects.Leave, _
                                                                        TableHandlers.Leave
        CType(sender, DataGridView).ClearSelection()
    End Sub

    Private Sub ButtonCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' OK only closes the form, exactly as Cancel does.
    ''' </summary>
    Private Sub ButtonOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonOK.Click
        Me.Close()
    End Sub

#End Region

#Region " Load data in tabs "

    ''' <summary>
    ''' Columns come from the designer because AutoGenerateColumns is off. Here the grid is bound
    ''' first and then filled through the BindingSource's List.
    ''' </summary>
    Private Sub LoadConfigurations()
        If TableConfigurations.DataSource Is Nothing Then
            TableConfigurations.AutoGenerateColumns = False
            TableConfigurations.DataSource = BindingSourceConfigurations

            DbConfigurationInfo.LoadConfigurations(Me.Application.ActiveWorkbook, BindingSourceConfigurations.List)
        End If
    End Sub

    Private Sub LoadDataTables()
        If TableDataTables.DataSource Is Nothing Then
            ' Only connected tables get a row. The rows are anonymous objects, so the grid's
            ' column DataPropertyNames must match these property names exactly. The editable
            ' column shows the localized "Yes" or an empty string.
            For Each listObject As DbListObject In DbListObjects.GetListObjects(Me.Application.ActiveWorkbook)
                If listObject.IsConnectedTable Then
                    BindingSourceDbListObjectGridInfo.List.Add( _
                        New With { _
                            .SheetName = listObject.Worksheet.Name, _
                            .QueryObject = listObject.DisplayQueryObject, _
                            .TranslatedType = listObject.TranslatedType, _
                            .DisplayIsEditable = If(listObject.IsEditable, _
                                                    LocalizationManager.GetString("Yes"), _
                                                    ""), _
                            .QueryList = listObject.QueryList, _
                            .UserName = listObject.Connection.UserName, _
                            .Server = listObject.Connection.ServerDisplayName, _
                            .Database = listObject.Connection.DatabaseOrFileName, _
                            .Provider = listObject.Connection.Provider.ProviderID})
                End If
            Next

            ' Binding happens after the loop, and the non-null DataSource it leaves becomes the
            ' guard that stops a second fill.
            TableDataTables.AutoGenerateColumns = False
            TableDataTables.DataSource = BindingSourceDbListObjectGridInfo
        End If
    End Sub

    Private Sub LoadQueryLists()
        If TableDatabaseObjects.DataSource Is Nothing Then
            ' The shared loader appends rows straight into the binding list before the grid is
            ' bound.
            LoadObjects(Me.Application.ActiveWorkbook, BindingSourceDbObjectGridInfo.List)

            TableDatabaseObjects.AutoGenerateColumns = False
            TableDatabaseObjects.DataSource = BindingSourceDbObjectGridInfo
        End If
    End Sub

    ''' <summary>
    ''' Shared so it can fill any IList without a form instance. It adds nothing when the add-in is
    ''' not enabled for wb. For each stored list whose name starts with the query-object prefix, it
    ''' decodes provider, server, database and query list from the name. It rebuilds a connection
    ''' from those values, has DbSaver load that query list's objects, and appends one
    ''' DbObjectGridInfo per object.
    ''' </summary>
    Friend Shared Sub LoadObjects(ByVal wb As Excel.Workbook, _
                                  ByVal list As IList)
        If Not AddInGlobal.AddInEnabled(wb) Then
            Exit Sub
        End If

        Dim dbWorkbook As DbWorkbook = DbApplication.GetDbWorkbook(wb)
        Dim provider As DbProvider = Nothing
        Dim server As String = Nothing
        Dim database As String = Nothing
        Dim queryList As String = Nothing

        Dim objectInfo As DbObjectInfo
        Dim connectionInfo As DbConnectedObjectInfo
        Dim objectInfoList As New List(Of DbObjectInfo)
        ' Names are read from the workbook storage area "SaveToDB_Data" and filtered by the given
        ' prefix.
        Dim headers As List(Of String) = Galtario.ExcelStorage.WorkbookAsDB.GetListNameList(wb, _
                                                                                          "SaveToDB_Data", _
                                                                                          "Objects of query object [")
        For headerIndex As Integer = 0 To headers.Count - 1
            ' The ByRef variables are overwritten on every header, so no value carries over from
            ' the previous header.
            ParseHeader(wb, headers(headerIndex), provider, server, database, queryList)

            ' Each header gets its own connection object built on the workbook's DbWorkbook.
            connectionInfo = New DbConnectedObjectInfo(dbWorkbook)
            With connectionInfo
                .Connection.Provider = provider
                .Connection.Server = server
                ' The parsed database text becomes the Database or the FileName, depending on what
                ' the provider's server supports. If it supports neither, the text is only shown
                ' in the grid's Database column.
                If provider.Server.IsDatabaseSupported Then
                    .Connection.Database = database
                ElseIf provider.Server.IsFileNameSupported Then
                    .Connection.FileName = database
                End If
                .QueryList = queryList
            End With

            ' The temporary list is reused across headers and must be emptied before DbSaver
            ' appends to it.
            objectInfoList.Clear()
            DbSaver.LoadObjects(wb, connectionInfo.Connection, connectionInfo.QueryList, objectInfoList)
            For i As Integer = 0 To objectInfoList.Count - 1
                objectInfo = objectInfoList(i)

                ' The row counts as editable for database tables, OData objects, or any object
                ' with a non-empty insert procedure. Procedures that are SQL text rather than a
                ' name are shown as "<sql code>".
                list.Add(New DbObjectGridInfo() With { _
                             .QueryList = queryList, _
                             .QueryObject = provider.Server.GetQueryObject(objectInfo.ObjectSchema, objectInfo.ObjectName), _
                             .ObjectSaveKey = DbConnectedObjectInfo.GetObjectSaveKey(objectInfo, connectionInfo.Connection), _
                             .TranslatedType = objectInfo.TranslatedType, _
                             .DisplayIsEditable = If(objectInfo.ObjectType.IsDbTable OrElse objectInfo.ObjectType.IsOData OrElse Not String.IsNullOrEmpty(objectInfo.InsertProcedure), _
                                                     LocalizationManager.GetString("Yes"), _
                                                     ""), _
                             .ServerKey = connectionInfo.Connection.ServerKey, _
                             .ServerType = connectionInfo.Connection.Provider.Server.ServerType, _
                             .Server = connectionInfo.Connection.ServerDisplayName, _
                             .ServerDatabaseKey = connectionInfo.Connection.ServerDatabaseKey, _
                             .Database = database, _
                             .InsertProcedure = If(DbSqlParser.IsSqlCode(objectInfo.InsertProcedure), _
                                                   "<sql code>", _
                                                   objectInfo.InsertProcedure), _
                             .UpdateProcedure = If(DbSqlParser.IsSqlCode(objectInfo.UpdateProcedure), _
                                                   "<sql code>", _
                                                   objectInfo.UpdateProcedure), _
                             .DeleteProcedure = If(DbSqlParser.IsSqlCode(objectInfo.DeleteProcedure), _
                                                   "<sql code>", _
                                                   objectInfo.DeleteProcedure), _
                             .EditProcedureType = objectInfo.EditProcedureType, _
                             .TranslatedName = objectInfo.TranslatedName, _
                             .TranlatedDesc = objectInfo.TranslatedDescription})
            Next
        Next
    End Sub

    ''' <summary>
    ''' Expects a name shaped like "...[database.querylist]...[server]". Example: "[db1.ql1] [srv1]"
    ''' gives database "db1", query list "ql1" and server "srv1". Because "srv1" has no dot, the
    ''' provider falls back to SQL Server OLE DB. If any of these delimiters is missing, IndexOf
    ''' returns -1 and Substring throws.
    ''' </summary>
    Private Shared Sub ParseHeader(ByVal wb As Excel.Workbook, _
                                   ByVal header As String, _
                                   ByRef provider As DbProvider, _
                                   ByRef server As String, _
                                   ByRef database As String, _
                                   ByRef queryList As String)
        Dim workString As String = header
        workString = workString.Substring(workString.IndexOf("["c) + 1)
        ' A quoted database may contain dots, so the end is the first quote-dot pair. Example:
        ' "\"my.db\".ql1] [x]" gives database "my.db", and skipping the two characters leaves
        ' "ql1] [x]".
        If workString.StartsWith("""", StringComparison.Ordinal) AndAlso _
                    workString.IndexOf("""." & "", 1, StringComparison.Ordinal) > 0 Then
            'Database name is enclosed in "..." and contains dot(s)
            workString = workString.Substring(1)
            database = workString.Substring(0, workString.IndexOf("""." & "", StringComparison.Ordinal))
            workString = workString.Substring(workString.IndexOf("""." & "", StringComparison.Ordinal) + 2)
        Else
            ' Without quotes, the database ends at the first dot, so a dotted name must be quoted
            ' to parse correctly.
            database = workString.Substring(0, workString.IndexOf("."c))
            workString = workString.Substring(workString.IndexOf("."c) + 1)
        End If

        queryList = workString.Substring(0, workString.IndexOf("]"c))

        ' Skips to the second bracket pair, which holds the server, optionally prefixed with a
        ' server type and a dot.
        workString = workString.Substring(workString.IndexOf("["c) + 1)
        server = workString.Substring(0, workString.IndexOf("]"c))

        'Determine provider by serverType
        If server.IndexOf("."c) <= 0 Then
            ' A server with no dot, or one starting with a dot, is treated as plain SQL Server
            ' text and left unchanged.
            provider = DbProviders.SqlServerOleDbProvider
            Exit Sub
        End If
        Dim serverType As DbServerType
        ' The parse ignores case. If the text before the first dot is not a DbServerType name, the
        ' whole string, prefix included, stays as the server.
        If Not [Enum].TryParse(Of DbServerType)(server.Substring(0, server.IndexOf("."c)), True, serverType) Then
            provider = DbProviders.SqlServerOleDbProvider
            Exit Sub
        End If
        ' Removes the recognized type prefix, leaving the real server name or connection text.
        server = server.Substring(server.IndexOf("."c) + 1)
        ' For ODBC data source strings, the provider is chosen from the string itself rather than
        ' by server type.
        If server.StartsWith("DSN=", StringComparison.OrdinalIgnoreCase) Then
            provider = DbProviders.GetProvider(server)
            Exit Sub
        End If
        ' In all other cases, the provider is looked up from the workbook together with the server
        ' type and server name.
        provider = DbExcelObjectTools.FindProvider(wb, serverType, server)
    End Sub

    ''' <summary>
    ''' Unlike the data-tables tab, this does not filter on IsConnectedTable. It adds one row per
    ''' handler of each list object, repeating the table's sheet and connection details on every
    ''' row.
    ''' </summary>
    Private Sub LoadHandlers()
        If TableHandlers.DataSource Is Nothing Then
            For Each listObject As DbListObject In DbListObjects.GetListObjects(Me.Application.ActiveWorkbook)
                For Each handler As DbHandlerInfo In listObject.Handlers
                    BindingSourceDbHandlerGridInfo.List.Add( _
                        New DbHandlerGridInfo() With { _
                            .SheetName = listObject.Worksheet.Name, _
                            .QueryObject = listObject.DisplayQueryObject, _
                            .Server = listObject.Connection.ServerDisplayName, _
                            .Database = listObject.Connection.DatabaseOrFileName, _
                            .ObjectSchema = handler.ObjectSchema, _
                            .ObjectName = handler.ObjectName, _
                            .ColumnName = handler.ColumnName, _
                            .EventName = handler.EventName, _
                            .HandlerSchema = handler.HandlerSchema, _
                            .HandlerName = handler.HandlerName, _
                            .HandlerType = handler.HandlerType.TypeName, _
                            .TargetSheet = handler.TargetSheet, _
                            .TranslatedHandlerName = handler.TranslatedHandlerName, _
                            .TranslatedHandlerDescription = handler.TranslatedHandlerDescription, _
                            .MenuOrder = handler.MenuOrder, _
                            .EditParameters = handler.EditParameters})

                Next
            Next
            TableHandlers.AutoGenerateColumns = False
            TableHandlers.DataSource = BindingSourceDbHandlerGridInfo
        End If
    End Sub

#End Region

#Region " Help "

    ''' <summary>
    ''' Help topics are chosen by tab name. The configurations tab and any unlisted tab get the same
    ''' topic as the data tables tab.
    ''' </summary>
    Private Function GetTopicID() As String
        Select Case TabControl.SelectedTab.Name
            Case "TabPageDataTables"
                Return "1013"
            Case "TabPageDatabaseObjects"
                Return "1014"
            Case "TabPageEventHandlers"
                Return "1015"
            Case Else
                Return "1013"
        End Select
    End Function

    Private Sub Form_HelpButtonClicked(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.HelpButtonClicked
        AppHelp.ShowHelp(Nothing, HelpNavigator.TopicId, GetTopicID())
        ' Cancelling suppresses the standard help-button handling after the topic has been opened.
        e.Cancel = True
    End Sub

    Private Sub Form_HelpRequested(ByVal sender As Object, ByVal hlpevent As HelpEventArgs) Handles MyBase.HelpRequested
        AppHelp.ShowHelp(Nothing, HelpNavigator.TopicId, GetTopicID())
        ' Marking the request handled stops it from being passed on to parent controls.
        hlpevent.Handled = True
    End Sub

    Private Sub ButtonHelp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonHelp.Click
        AppHelp.ShowHelp(Nothing, HelpNavigator.TopicId, GetTopicID())
    End Sub

#End Region

End Class
End Namespace
