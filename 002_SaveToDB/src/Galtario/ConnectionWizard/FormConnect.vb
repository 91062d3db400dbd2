Imports Galtario.Core
Imports Galtario.Data
Imports SaveToDB

Namespace Galtario.ConnectionWizard
''' <summary>
''' The connection wizard: provider, then server and sign-in (or a file, or a URL), database, and
''' the step of the dialog mode: the object to insert, the new table to publish, the fields to
''' merge into, the tables to change, the configuration sheets, or the configuration itself.
''' Next and Finish check and keep a step's choices in ConnectionData; a failure shows in
''' LabelMessage and keeps the step.
''' </summary>
Friend Class FormConnect
    Inherits Form

    Friend Property DialogMode As ConnectDialogMode
    Friend ReadOnly Property ConnectionData As New ConnectionData

#Region " Controls "

    Friend ReadOnly LabelTitle As New Label With {.Dock = DockStyle.Top, .Height = 28, .Font = New Font(SystemFonts.DefaultFont, FontStyle.Bold)}
    Friend ReadOnly PanelPages As New Panel With {.Dock = DockStyle.Fill}
    Friend ReadOnly LabelMessage As New Label With {.Dock = DockStyle.Bottom, .Height = 40, .ForeColor = Color.DarkRed}
    Friend ReadOnly CheckBoxEnableAddIn As New CheckBox With {.Text = "Enable the add-in in this workbook", .AutoSize = True}
    Friend ReadOnly ButtonBack As New Button With {.Text = "< Back"}
    Friend ReadOnly ButtonNext As New Button With {.Text = "Next >"}
    Friend ReadOnly ButtonFinish As New Button With {.Text = "Finish"}
    Friend ReadOnly ButtonCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}

    Friend ReadOnly ComboBoxProvider As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}

    Friend ReadOnly ComboBoxServer As New ComboBox
    Friend ReadOnly CheckBoxIntegratedSecurity As New CheckBox With {.Text = "Windows authentication"}
    Friend ReadOnly TextBoxUserName As New TextBox
    Friend ReadOnly TextBoxPassword As New TextBox With {.UseSystemPasswordChar = True}

    Friend ReadOnly TextBoxFileName As New TextBox
    Friend ReadOnly ButtonBrowse As New Button With {.Text = "Browse..."}
    Friend ReadOnly ComboBoxUrl As New ComboBox

    Friend ReadOnly ComboBoxDatabase As New ComboBox
    Friend ReadOnly TextBoxQueryList As New TextBox
    Friend ReadOnly CheckBoxQueryLocked As New CheckBox With {.Text = "Lock the query list"}

    Friend ReadOnly ListBoxObjects As New ListBox With {.Height = 160}
    Friend ReadOnly TextBoxQueryText As New TextBox With {.Multiline = True, .Height = 60, .ScrollBars = ScrollBars.Vertical}

    Friend ReadOnly TextBoxTableName As New TextBox
    Friend ReadOnly DataGridViewColumns As New DataGridView With {.Height = 150, .AutoGenerateColumns = False,
        .AllowUserToAddRows = False, .AllowUserToDeleteRows = False}
    Friend ReadOnly TextBoxCreateTableSql As New TextBox With {.Multiline = True, .ReadOnly = True, .Height = 70, .ScrollBars = ScrollBars.Both}

    Friend ReadOnly CheckedListBoxFields As New CheckedListBox With {.Height = 200, .CheckOnClick = True}
    Friend ReadOnly CheckedListBoxTables As New CheckedListBox With {.Height = 200, .CheckOnClick = True}
    Friend ReadOnly CheckedListBoxSheets As New CheckedListBox With {.Height = 200, .CheckOnClick = True}
    Friend ReadOnly RadioButtonInstallConfiguration As New RadioButton With {.Text = "Install the configuration tables", .Checked = True}
    Friend ReadOnly RadioButtonRemoveConfiguration As New RadioButton With {.Text = "Remove the configuration tables"}

    Friend ReadOnly PageProvider As TableLayoutPanel
    Friend ReadOnly PageServer As TableLayoutPanel
    Friend ReadOnly PageFile As TableLayoutPanel
    Friend ReadOnly PageUrl As TableLayoutPanel
    Friend ReadOnly PageDatabase As TableLayoutPanel
    Friend ReadOnly PageObject As TableLayoutPanel
    Friend ReadOnly PagePublish As TableLayoutPanel
    Friend ReadOnly PageFields As TableLayoutPanel
    Friend ReadOnly PageTables As TableLayoutPanel
    Friend ReadOnly PageSheets As TableLayoutPanel
    Friend ReadOnly PageConfiguration As TableLayoutPanel

#End Region

#Region " State "

    Private _Page As TableLayoutPanel
    Private ReadOnly _PreviousPages As New Stack(Of TableLayoutPanel)
    Private _Providers As IList(Of DbProvider)
    Private ReadOnly _ListedObjects As New List(Of DbObjectInfo)
    Private ReadOnly _MergeFields As New List(Of DbFieldInfo)
    Private _TablesToChange As List(Of IChangeConnectionInfo)
    Private ReadOnly _Sheets As New List(Of DbSheetConfig)
    Private _PublishServerType As DbServerType = DbServerType.Unknown
    ''' <summary>
    ''' Server and database of the connection the wizard started with: its tables are the ones
    ''' proposed for a change of connection.
    ''' </summary>
    Private _StartServer As String
    Private _StartDatabase As String

#End Region

    Friend Sub New()
        Text = "SaveToDB Connection Wizard"
        ClientSize = New Size(600, 460)
        StartPosition = FormStartPosition.CenterScreen
        MinimizeBox = False
        MaximizeBox = False
        ShowInTaskbar = False
        CancelButton = ButtonCancel

        PageProvider = AddPage("Select a data provider", "Provider:", ComboBoxProvider)
        PageServer = AddPage("Connect to the server", "Server:", ComboBoxServer, Nothing, CheckBoxIntegratedSecurity,
                             "User name:", TextBoxUserName, "Password:", TextBoxPassword)
        PageFile = AddPage("Select the file", "File:", TextBoxFileName, Nothing, ButtonBrowse)
        PageUrl = AddPage("Enter the web address", "URL:", ComboBoxUrl)
        PageDatabase = AddPage("Select the database", "Database:", ComboBoxDatabase, "Query list:", TextBoxQueryList, Nothing, CheckBoxQueryLocked)
        PageObject = AddPage("Select the object", "Object:", ListBoxObjects, "Or a query:", TextBoxQueryText)
        PagePublish = AddPage("Define the new table", "Table name:", TextBoxTableName, Nothing, DataGridViewColumns, "SQL:", TextBoxCreateTableSql)
        PageFields = AddPage("Select the fields the table fills", Nothing, CheckedListBoxFields)
        PageTables = AddPage("Select the tables to connect to this database", Nothing, CheckedListBoxTables)
        PageSheets = AddPage("Select the configuration sheets", Nothing, CheckedListBoxSheets)
        PageConfiguration = AddPage("Manage the configuration tables", Nothing, RadioButtonInstallConfiguration, Nothing, RadioButtonRemoveConfiguration)

        With DataGridViewColumns.Columns
            .Add(New DataGridViewTextBoxColumn With {.DataPropertyName = "ExcelColumnName", .HeaderText = "Excel column", .ReadOnly = True})
            .Add(New DataGridViewTextBoxColumn With {.DataPropertyName = "DbColumnName", .HeaderText = "Column"})
            .Add(New DataGridViewTextBoxColumn With {.DataPropertyName = "DbDataType", .HeaderText = "Data type", .Width = 180})
            .Add(New DataGridViewCheckBoxColumn With {.DataPropertyName = "IsPrimaryKey", .HeaderText = "Key", .Width = 40})
        End With

        Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 36, .FlowDirection = FlowDirection.RightToLeft}
        buttons.Controls.AddRange(New Control() {ButtonCancel, ButtonFinish, ButtonNext, ButtonBack, CheckBoxEnableAddIn})
        Controls.AddRange(New Control() {PanelPages, LabelMessage, buttons, LabelTitle})

        AddHandler ButtonNext.Click, Sub() GoNext()
        AddHandler ButtonBack.Click, Sub() GoBack()
        AddHandler ButtonFinish.Click, Sub() Finish()
        AddHandler ButtonBrowse.Click, Sub() BrowseFile()
        AddHandler TextBoxTableName.TextChanged, Sub() ShowCreateTableSql()
        AddHandler DataGridViewColumns.CellValueChanged, Sub() ShowCreateTableSql()
    End Sub

    ''' <summary>
    ''' A hidden page of label and control rows; a row without a label holds its control alone.
    ''' </summary>
    Private Function AddPage(ByVal title As String, ByVal ParamArray rows() As Object) As TableLayoutPanel
        Dim page As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .Visible = False, .Tag = title, .AutoScroll = True}
        page.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        page.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        For i = 0 To rows.Length - 1 Step 2
            Dim control = DirectCast(rows(i + 1), Control)
            control.Dock = DockStyle.Fill
            If rows(i) Is Nothing Then
                page.Controls.Add(control)
                page.SetColumnSpan(control, 2)
            Else
                page.Controls.Add(New Label With {.Text = CStr(rows(i)), .AutoSize = True, .Anchor = AnchorStyles.Left})
                page.Controls.Add(control)
            End If
        Next
        PanelPages.Controls.Add(page)
        Return page
    End Function

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        LocalizationManager.Load(Me)
        With ConnectionData
            _StartServer = .Connection.ServerDisplayName
            _StartDatabase = .Connection.DatabaseOrFileName
            _Providers = .Factory.GetProviders(DialogMode = ConnectDialogMode.PublishTable OrElse DialogMode = ConnectDialogMode.ColumnChanges OrElse
                                               DialogMode = ConnectDialogMode.EnableAddInDialog OrElse DialogMode = ConnectDialogMode.DisableAddInDialog)
            CheckBoxEnableAddIn.Checked = .EnableAddIn
        End With
        CheckBoxEnableAddIn.Visible = DialogMode = ConnectDialogMode.InsertTable OrElse DialogMode = ConnectDialogMode.InsertPivotTable OrElse
                                      DialogMode = ConnectDialogMode.ChangeQuery OrElse DialogMode = ConnectDialogMode.ChangeConnection
        For Each provider In _Providers
            ComboBoxProvider.Items.Add(provider.Server.Name & " (" & If(provider.ProviderID, provider.ProviderName) & ")")
            If provider Is ConnectionData.Connection.Provider Then ComboBoxProvider.SelectedIndex = ComboBoxProvider.Items.Count - 1
        Next
        If ComboBoxProvider.SelectedIndex < 0 AndAlso ComboBoxProvider.Items.Count > 0 Then ComboBoxProvider.SelectedIndex = 0
        ShowPage(PageProvider)
    End Sub

#Region " Navigation "

    Private Sub ShowPage(ByVal page As TableLayoutPanel)
        If _Page IsNot Nothing Then _Page.Visible = False
        _Page = page
        page.Visible = True
        LabelTitle.Text = LocalizationManager.GetString(CStr(page.Tag))
        Dim isLast = NextPage(page) Is Nothing
        ButtonBack.Enabled = _PreviousPages.Count > 0
        ButtonNext.Enabled = Not isLast
        ButtonFinish.Enabled = isLast
    End Sub

    ''' <summary>
    ''' The step after the page for the mode and the chosen provider; Nothing after the last.
    ''' </summary>
    Private Function NextPage(ByVal page As TableLayoutPanel) As TableLayoutPanel
        Dim provider = If(page Is PageProvider AndAlso ComboBoxProvider.SelectedIndex >= 0, _Providers(ComboBoxProvider.SelectedIndex), ConnectionData.Connection.Provider)
        Dim server = provider.Server
        If page Is PageProvider Then
            If provider.ProviderType = DbProviderType.Web Then Return PageUrl
            If server.IsFileNameSupported Then Return PageFile
            Return PageServer
        ElseIf page Is PageServer AndAlso server.IsDatabaseSupported Then
            Return PageDatabase
        ElseIf (page Is PageUrl OrElse page Is PageFile) AndAlso Not server.IsSqlDB Then
            Return If(DialogMode = ConnectDialogMode.ChangeSourceFile, PageTables, Nothing)
        ElseIf page Is PageServer OrElse page Is PageDatabase OrElse page Is PageUrl OrElse page Is PageFile Then
            Select Case DialogMode
                Case ConnectDialogMode.InsertTable, ConnectDialogMode.InsertPivotTable, ConnectDialogMode.ChangeQuery, ConnectDialogMode.ColumnChanges
                    Return PageObject
                Case ConnectDialogMode.PublishTable
                    Return PagePublish
                Case ConnectDialogMode.ChangeSourceFile
                    Return PageTables
                Case ConnectDialogMode.EnableAddInDialog
                    Return PageSheets
                Case ConnectDialogMode.DisableAddInDialog
                    Return PageConfiguration
            End Select
        ElseIf page Is PageObject AndAlso DialogMode = ConnectDialogMode.ColumnChanges Then
            Return PageFields
        End If
        Return Nothing
    End Function

    Private Sub GoNext()
        Dim page = NextPage(_Page)
        If page Is Nothing OrElse Not LeavePage(_Page) OrElse Not EnterPage(page) Then Return
        _PreviousPages.Push(_Page)
        ShowPage(page)
    End Sub

    Private Sub GoBack()
        If _PreviousPages.Count = 0 Then Return
        LabelMessage.Text = Nothing
        ShowPage(_PreviousPages.Pop())
    End Sub

    Private Sub Finish()
        If NextPage(_Page) IsNot Nothing OrElse Not LeavePage(_Page) Then Return
        If CheckBoxEnableAddIn.Visible Then ConnectionData.EnableAddIn = CheckBoxEnableAddIn.Checked
        DialogResult = DialogResult.OK
    End Sub

    ''' <summary>
    ''' Shows the failure of a step; returns False.
    ''' </summary>
    Private Function ShowMessage(ByVal message As String) As Boolean
        LabelMessage.Text = message
        Return False
    End Function

#End Region

#Region " Entering a page "

    ''' <summary>
    ''' Fills the page from ConnectionData and the database; False keeps the wizard where it is.
    ''' </summary>
    Private Function EnterPage(ByVal page As TableLayoutPanel) As Boolean
        LabelMessage.Text = Nothing
        With ConnectionData
            Dim connection = .Connection
            If page Is PageServer Then
                ComboBoxServer.Items.Clear()
                For Each server In .Helper.GetServerList(connection.Provider.Server)
                    ComboBoxServer.Items.Add(server)
                Next
                If Not connection.IsServerCredentialsOk Then
                    If String.IsNullOrEmpty(connection.Server) AndAlso ComboBoxServer.Items.Count > 0 Then connection.Server = CStr(ComboBoxServer.Items(0))
                    .Helper.FindServerConnectionString(connection)
                End If
                ComboBoxServer.Text = connection.Server
                CheckBoxIntegratedSecurity.Checked = connection.IntegratedSecurity
                TextBoxUserName.Text = connection.UserName
                TextBoxPassword.Text = connection.Password
            ElseIf page Is PageFile Then
                TextBoxFileName.Text = connection.FileName
            ElseIf page Is PageUrl Then
                ComboBoxUrl.Items.Clear()
                Dim urls = .Helper.GetUrlList()
                If urls IsNot Nothing Then ComboBoxUrl.Items.AddRange(urls)
                ComboBoxUrl.Text = .Url
            ElseIf page Is PageDatabase Then
                ComboBoxDatabase.Text = connection.Database
                TextBoxQueryList.Text = .QueryList
                CheckBoxQueryLocked.Checked = .QueryLocked
            ElseIf page Is PageObject Then
                Return EnterObjectPage()
            ElseIf page Is PagePublish Then
                Dim server = connection.Provider.Server
                If _PublishServerType <> server.ServerType Then
                    For Each column In .ColumnInfoList
                        If column.ColumnIndex = 0 OrElse Not String.IsNullOrEmpty(column.DbColumnName) Then column.DbDataType = DbObjectFactory.GetDbDataType(server, column)
                    Next
                    _PublishServerType = server.ServerType
                End If
                DataGridViewColumns.DataSource = Nothing
                DataGridViewColumns.DataSource = .ColumnInfoList
                ShowCreateTableSql()
            ElseIf page Is PageFields Then
                If Not .Factory.LoadFields(DbApplication.GetDbWorkbook(DirectCast(.Helper, ConnectionWizardHelper).Workbook), ConnectionData, _MergeFields) Then
                    Return ShowMessage(DbLoader.LastMessage)
                End If
                CheckedListBoxFields.Items.Clear()
                For Each field In _MergeFields
                    CheckedListBoxFields.Items.Add(field.Name, .FieldColumns Is Nothing OrElse .FieldColumns.ContainsKey(field.Name))
                Next
            ElseIf page Is PageTables Then
                _TablesToChange = .Helper.GetObjectsToChangeConnection(connection).ToList()
                CheckedListBoxTables.Items.Clear()
                For Each table In _TablesToChange
                    CheckedListBoxTables.Items.Add(String.Format("{0}!{1}: {2}, {3}, {4} ({5})", table.SheetName, table.ListObjectName, table.QueryObject, table.Server, table.Database, table.UserName),
                        String.Equals(table.Server, _StartServer, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(table.Database, _StartDatabase, StringComparison.OrdinalIgnoreCase))
                Next
            ElseIf page Is PageSheets Then
                If Not .Factory.LoadConfigurationSheets(connection, _Sheets) Then Return ShowMessage(DbLoader.LastMessage)
                CheckedListBoxSheets.Items.Clear()
                For Each sheet In _Sheets
                    CheckedListBoxSheets.Items.Add(sheet.SheetName & ": " & sheet.QueryObject, sheet.Found)
                Next
            End If
        End With
        Return True
    End Function

    Private Function EnterObjectPage() As Boolean
        With ConnectionData
            If Not .Factory.LoadObjects(ConnectionData) Then Return ShowMessage(DbLoader.LastMessage)
            _ListedObjects.Clear()
            ListBoxObjects.Items.Clear()
            For Each item As DbObjectInfo In .ObjectInfoList
                If DialogMode = ConnectDialogMode.ColumnChanges AndAlso Not item.ObjectType.IsDbTable Then Continue For
                _ListedObjects.Add(item)
                ListBoxObjects.Items.Add(.Connection.Provider.Server.GetQueryObject(item.ObjectSchema, item.ObjectName) & " (" & item.ObjectType.TypeName & ")")
                If DbObjectInfo.EqualSchemaNameType(item, .ObjectInfo) Then ListBoxObjects.SelectedIndex = ListBoxObjects.Items.Count - 1
            Next
            TextBoxQueryText.Text = If(.ObjectInfo.ObjectType.IsDbCustomCode, .ObjectInfo.ObjectCode, Nothing)
            TextBoxQueryText.Enabled = DialogMode <> ConnectDialogMode.ColumnChanges
        End With
        Return True
    End Function

#End Region

#Region " Leaving a page "

    ''' <summary>
    ''' Keeps the choices of the page in ConnectionData and checks them (on the server page by
    ''' connecting); the last page does its job here. False keeps the page.
    ''' </summary>
    Private Function LeavePage(ByVal page As TableLayoutPanel) As Boolean
        LabelMessage.Text = Nothing
        With ConnectionData
            Dim connection = .Connection
            If page Is PageProvider Then
                If ComboBoxProvider.SelectedIndex < 0 Then Return ShowMessage(LocalizationManager.GetString("Select a data provider."))
                connection.Provider = _Providers(ComboBoxProvider.SelectedIndex)
            ElseIf page Is PageServer Then
                connection.Server = ComboBoxServer.Text
                connection.IntegratedSecurity = CheckBoxIntegratedSecurity.Checked
                connection.UserName = If(CheckBoxIntegratedSecurity.Checked, Nothing, TextBoxUserName.Text)
                connection.Password = If(CheckBoxIntegratedSecurity.Checked, Nothing, TextBoxPassword.Text)
                If Not connection.IntegratedSecurity AndAlso String.IsNullOrEmpty(connection.Password) Then .Helper.FindUserPassword(connection)
                If Not connection.IsServerCredentialsOk Then Return ShowMessage(LocalizationManager.GetString("Enter the server and the user name."))
                Dim databases As New List(Of String)
                If Not .Factory.LoadDatabases(connection, databases) Then Return ShowMessage(DbLoader.LastMessage)
                ComboBoxDatabase.Items.Clear()
                For Each database In databases.Union(.Helper.GetDatabaseList(connection), StringComparer.OrdinalIgnoreCase)
                    ComboBoxDatabase.Items.Add(database)
                Next
            ElseIf page Is PageFile Then
                If String.IsNullOrEmpty(TextBoxFileName.Text) Then Return ShowMessage(LocalizationManager.GetString("Select the file."))
                connection.FileName = TextBoxFileName.Text
                If Not connection.Provider.Server.IsSqlDB Then SetSourceObject("TEXT", TextBoxFileName.Text)
            ElseIf page Is PageUrl Then
                If String.IsNullOrEmpty(ComboBoxUrl.Text) Then Return ShowMessage(LocalizationManager.GetString("Enter the web address."))
                .Url = ComboBoxUrl.Text
                connection.ServiceUrl = WebAuth.WebAuthClient.DiscoverServiceUrl(.Url)
                SetSourceObject("HTTP", .Url)
            ElseIf page Is PageDatabase Then
                If String.IsNullOrEmpty(ComboBoxDatabase.Text) Then Return ShowMessage(LocalizationManager.GetString("Select the database."))
                connection.Database = ComboBoxDatabase.Text
                .QueryList = If(String.IsNullOrEmpty(TextBoxQueryList.Text), Nothing, TextBoxQueryList.Text)
                .QueryLocked = CheckBoxQueryLocked.Checked
            ElseIf page Is PageObject Then
                If TextBoxQueryText.Enabled AndAlso Not String.IsNullOrWhiteSpace(TextBoxQueryText.Text) Then
                    .ObjectInfo.CopyFromObjectInfo(New DbObjectInfo With {.ObjectCode = TextBoxQueryText.Text})
                    .ObjectInfo.ObjectType.TypeName = "CUSTOMCODE"
                ElseIf ListBoxObjects.SelectedIndex >= 0 Then
                    .ObjectInfo.CopyFromObjectInfo(_ListedObjects(ListBoxObjects.SelectedIndex))
                Else
                    Return ShowMessage(LocalizationManager.GetString("Select an object."))
                End If
            ElseIf page Is PagePublish Then
                Return PublishTable()
            ElseIf page Is PageFields Then
                .Fields.Clear()
                For Each index As Integer In CheckedListBoxFields.CheckedIndices
                    .Fields.Add(_MergeFields(index))
                Next
                If .Fields.Count = 0 Then Return ShowMessage(LocalizationManager.GetString("Select the fields."))
            ElseIf page Is PageTables Then
                For i = 0 To _TablesToChange.Count - 1
                    _TablesToChange(i).Apply = CheckedListBoxTables.GetItemChecked(i)
                    If _TablesToChange(i).Apply Then _TablesToChange(i).ChangeConnection(connection)
                Next
            ElseIf page Is PageSheets Then
                .SheetObjectInfoList.Clear()
                For Each index As Integer In CheckedListBoxSheets.CheckedIndices
                    If _Sheets(index).Found Then .SheetObjectInfoList.Add(_Sheets(index))
                Next
            ElseIf page Is PageConfiguration Then
                If Not .Factory.ChangeConfiguration(connection, RadioButtonInstallConfiguration.Checked) Then Return ShowMessage(DbLoader.LastMessage)
            End If
        End With
        Return True
    End Function

    ''' <summary>
    ''' A web page or a text file is the object itself, in the fixed locked query list.
    ''' </summary>
    Private Sub SetSourceObject(ByVal typeName As String, ByVal code As String)
        With ConnectionData
            .ObjectInfo.CopyFromObjectInfo(New DbObjectInfo With {.ObjectCode = code})
            .ObjectInfo.ObjectType.TypeName = typeName
            .QueryList = "(Default)"
            .QueryLocked = True
        End With
    End Sub

    ''' <summary>
    ''' The new table the publish creates, as written in SQL.
    ''' </summary>
    Private Function NewTable() As DbObjectInfo
        Dim table As New DbObjectInfo
        table.SetQueryObject(TextBoxTableName.Text)
        table.ObjectType.TypeName = "TABLE"
        Return table
    End Function

    Private Sub ShowCreateTableSql()
        If Not PagePublish.Visible OrElse String.IsNullOrEmpty(TextBoxTableName.Text) Then Return
        Dim table = NewTable()
        TextBoxCreateTableSql.Text = ConnectionData.Factory.GetCreateTableSql(ConnectionData,
            ConnectionData.Connection.Provider.Server.GetQueryObject(table.ObjectSchema, table.ObjectName))
    End Sub

    ''' <summary>
    ''' Creates the new table with the data of the Excel table; the new table becomes the object.
    ''' </summary>
    Private Function PublishTable() As Boolean
        With ConnectionData
            Dim table = NewTable()
            If String.IsNullOrEmpty(table.ObjectName) Then Return ShowMessage(LocalizationManager.GetString("Enter the table name."))
            If Not .Factory.PublishTable(ConnectionData, .Connection.Provider.Server.GetQueryObject(table.ObjectSchema, table.ObjectName)) Then
                Return ShowMessage(DbLoader.LastMessage)
            End If
            .ObjectInfo.CopyFromObjectInfo(table)
        End With
        Return True
    End Function

    Private Sub BrowseFile()
        Using dialog As New OpenFileDialog With {.InitialDirectory = ConnectionData.InitialDirectory, .FileName = TextBoxFileName.Text}
            If dialog.ShowDialog(Me) = DialogResult.OK Then TextBoxFileName.Text = dialog.FileName
        End Using
    End Sub

#End Region

End Class
End Namespace
