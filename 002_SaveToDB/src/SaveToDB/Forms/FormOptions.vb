' Loads add-in, workbook and table-view settings into the options dialog when it opens, and writes
' them back only when OK is pressed; Cancel or closing the form discards edits. Form_Load fills
' the language combo boxes from LocalizationManager culture lists, and SaveOptions maps the
' selected indexes back through the same lists, offset by the fixed entries placed first. Global
' settings go to DbRegistry and the shared DbWorkbook properties, and per-workbook ones go to
' ActiveDbWorkbook, which may be Nothing. The developer buttons act on Excel's active workbook
' through DbSheets, then re-run UpdateDeveloperButtons so the enabled states match the new sheet
' state.
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports Galtario.Core
Imports Galtario.WebAuth.WebAuthSecurity
Imports SaveToDB.AppReg
Imports Excel = Microsoft.Office.Interop.Excel

Namespace SaveToDB.Forms
Partial Public Class FormOptions
    ''' <summary>
    ''' Must be set before the form loads, because LoadTableViewsOptions reads Application.Version
    ''' and UpdateDeveloperButtons reads Application.ActiveWorkbook during Load.
    ''' </summary>
    Friend Property Application As Excel.Application
    ''' <summary>
    ''' When Nothing, the workbook data-language combo and the per-workbook encryption check box are
    ''' disabled, and SaveOptions skips every workbook-level setting.
    ''' </summary>
    Friend Property ActiveDbWorkbook As DbWorkbook
    ''' <summary>
    ''' One-based tab number to open on; for example StartTab = 2 selects TabControl index 1, while
    ''' 0 or a value above TabCount keeps the designer's default tab.
    ''' </summary>
    Friend Property StartTab As Integer

    ''' <summary>
    ''' Callback run by ButtonCleanSheets_Click after the config sheets are rebuilt; it is shared,
    ''' so one assignment serves every instance of the form.
    ''' </summary>
    Private Shared _CleanDataSheets As CleanDataSheetsDelegate

    ''' <summary>
    ''' Write-only, so the form reaches the callback only through the backing field
    ''' _CleanDataSheets.
    ''' </summary>
    Friend Shared WriteOnly Property CleanDataSheets As CleanDataSheetsDelegate
        Set(value As CleanDataSheetsDelegate)
            Salt.AppendChar("f"c)
            IV.AppendChar("m"c)
            Password.AppendChar("f"c)
            Iterations += 21
            _CleanDataSheets = value
        End Set
    End Property

    Private Sub SaveOptions()
        ' SelectedIndex is -1 when Form_Load found no culture matching the current UI language; in
        ' that case the stored display language is left unchanged.
        If ComboBoxDisplayLanguage.SelectedIndex >= 0 Then
            ' The index maps correctly only because AvailableInterfaceCultures is called with the
            ' same prefix as in Form_Load, giving the same list order.
            DbRegistry.DisplayLanguage =
                LocalizationManager.AvailableInterfaceCultures("SaveToDB-")(ComboBoxDisplayLanguage.SelectedIndex).Name
        End If

        ' Index 0 is the "No translation" entry added first, so installed cultures start at index
        ' 1; for example, index 3 maps to InstalledCultures()(2).
        If ComboBoxDefaultDataLanguage.SelectedIndex = 0 Then
            DbWorkbook.DefaultDataCultureInfo = Nothing
        Else
            DbWorkbook.DefaultDataCultureInfo = LocalizationManager.InstalledCultures()(ComboBoxDefaultDataLanguage.SelectedIndex - 1)
        End If

        If ActiveDbWorkbook IsNot Nothing Then
            ' The workbook combo has two fixed entries, 0 "The same as default" and 1 "No
            ' translation", so the culture at index n is InstalledCultures()(n - 2).
            Select Case ComboBoxWorkbookDataLanguage.SelectedIndex
                Case 0
                    ActiveDbWorkbook.IsDefaultDataLanguage = True
                Case 1
                    ActiveDbWorkbook.DataCultureInfo = Nothing
                Case Else
                    ActiveDbWorkbook.DataCultureInfo = LocalizationManager.InstalledCultures()(ComboBoxWorkbookDataLanguage.SelectedIndex - 2)
            End Select
        End If

        DbRegistry.SetValue("ShowInfoGroup", CheckBoxShowInfoGroup.Checked)
        ' Empty text falls back to 50. The "0" prefix does not change the value: "12" becomes
        ' "012" and parses to 12.
        DbRegistry.ParameterHistoryLimit = If(
            String.IsNullOrEmpty(TextBoxParameterHistoryLimit.Text),
            50,
            Integer.Parse("0" & TextBoxParameterHistoryLimit.Text, CultureInfo.InvariantCulture))

        ' Empty text falls back to a 15 connection timeout, using the same digit parsing as the
        ' history limit.
        DbRegistry.ConnectionTimeout = If(
            String.IsNullOrEmpty(TextBoxConnectionTimeout.Text),
            15,
            Integer.Parse("0" & TextBoxConnectionTimeout.Text, CultureInfo.InvariantCulture))

        ' Empty text falls back to a 60 command timeout.
        DbRegistry.CommandTimeout = If(
            String.IsNullOrEmpty(TextBoxCommandTimeout.Text),
            60,
            Integer.Parse("0" & TextBoxCommandTimeout.Text, CultureInfo.InvariantCulture))

        DbRegistry.GenerateSingleLineSQL = CheckBoxGenerateSingleLineSQL.Checked
        DbRegistry.HideAdvancedMenuItems = CheckBoxHideAdvancedMenuItems.Checked

        ' Writes every table-view option and reloads the ribbon before the workbook password
        ' settings below are stored.
        SaveTableViewsOptions()

        If ActiveDbWorkbook IsNot Nothing Then
            ' An indeterminate check box stores Nothing, meaning the workbook has no choice of its
            ' own; checked and unchecked store True and False.
            ActiveDbWorkbook.EncryptThisWorkbookPasswords = If(
                CheckBoxEncryptPasswordsInThisWorkbook.CheckState <> CheckState.Indeterminate,
                (CheckBoxEncryptPasswordsInThisWorkbook.Checked),
                CType(Nothing, Boolean?))
        End If

        DbWorkbook.EncryptPasswordsByDefault = CheckBoxEncryptPasswordsByDefault.Checked

    End Sub

    Private Sub Form_Load(sender As Object, e As EventArgs) _
        Handles MyBase.Load

        ' Display language
        Const prefix As String = "SaveToDB-"
        ' The entry whose two-letter code matches the current UI culture is selected; if several
        ' cultures share that language, the last one wins.
        For Each cultureInfo As CultureInfo In LocalizationManager.AvailableInterfaceCultures(prefix)
            Dim i = ComboBoxDisplayLanguage.Items.Add(cultureInfo.DisplayName)
            If cultureInfo.TwoLetterISOLanguageName =
               LocalizationManager.CultureInfo.TwoLetterISOLanguageName Then

                ComboBoxDisplayLanguage.SelectedIndex = i
            End If
        Next cultureInfo

        ' Default data languages
        Dim defaultDataCultureInfo = DbWorkbook.DefaultDataCultureInfo
        ' The "No translation" sentinel can never equal a two-letter ISO code, so with no default
        ' culture the loop below never moves the selection off index 0.
        Dim defaultDataCultureName =
            If(defaultDataCultureInfo Is Nothing,
               "No translation",
               defaultDataCultureInfo.TwoLetterISOLanguageName)

        ComboBoxDefaultDataLanguage.Items.Add(LocalizationManager.GetString("No translation"))
        ComboBoxDefaultDataLanguage.SelectedIndex = 0

        For Each cultureInfo As CultureInfo In LocalizationManager.InstalledCultures()
            Dim i = ComboBoxDefaultDataLanguage.Items.Add(cultureInfo.DisplayName)
            ' Matching is by language only, so when several installed cultures share a two-letter
            ' code, the last one in the list is selected.
            If cultureInfo.TwoLetterISOLanguageName = defaultDataCultureName Then
                ComboBoxDefaultDataLanguage.SelectedIndex = i
            End If
        Next cultureInfo

        ' Workbook data language
        If ActiveDbWorkbook Is Nothing Then
            ComboBoxWorkbookDataLanguage.Enabled = False
        Else
            Dim dataCultureInfo = ActiveDbWorkbook.DataCultureInfo
            Dim dataCultureName =
                If(dataCultureInfo Is Nothing,
                   "No translation",
                   dataCultureInfo.TwoLetterISOLanguageName)

            ComboBoxWorkbookDataLanguage.Items.Add(LocalizationManager.GetString("The same as default"))
            ComboBoxWorkbookDataLanguage.Items.Add(LocalizationManager.GetString("No translation"))
            ' Starts on a fixed entry; the loop below moves the selection to a culture only when
            ' the workbook does not follow the default.
            ComboBoxWorkbookDataLanguage.SelectedIndex = If(ActiveDbWorkbook.IsDefaultDataLanguage, 0, 1)

            For Each cultureInfo As CultureInfo In LocalizationManager.InstalledCultures()
                Dim i = ComboBoxWorkbookDataLanguage.Items.Add(cultureInfo.DisplayName)
                If Not ActiveDbWorkbook.IsDefaultDataLanguage AndAlso
                    cultureInfo.TwoLetterISOLanguageName = dataCultureName Then

                    ComboBoxWorkbookDataLanguage.SelectedIndex = i
                End If
            Next cultureInfo
        End If

        ' When the registry has no value yet, the info group is shown by default.
        CheckBoxShowInfoGroup.Checked = CType(DbRegistry.GetValue("ShowInfoGroup", True), Boolean)
        TextBoxParameterHistoryLimit.Text =
            DbRegistry.ParameterHistoryLimit.
            ToString(CultureInfo.InvariantCulture)

        TextBoxConnectionTimeout.Text =
            DbRegistry.ConnectionTimeout.
            ToString(CultureInfo.InvariantCulture)

        TextBoxCommandTimeout.Text =
            DbRegistry.CommandTimeout.
            ToString(CultureInfo.InvariantCulture)

        CheckBoxGenerateSingleLineSQL.Checked = DbRegistry.GenerateSingleLineSQL

        ' Passwords
        CheckBoxEncryptPasswordsByDefault.Checked = DbWorkbook.EncryptPasswordsByDefault
        ' Three states: with no workbook the box is indeterminate and disabled; with an explicit
        ' workbook value it is checked or unchecked; with no workbook value it is indeterminate,
        ' which SaveOptions stores back as Nothing.
        If ActiveDbWorkbook Is Nothing Then
            CheckBoxEncryptPasswordsInThisWorkbook.CheckState = CheckState.Indeterminate
            CheckBoxEncryptPasswordsInThisWorkbook.Enabled = False
        ElseIf ActiveDbWorkbook.EncryptThisWorkbookPasswords.HasValue Then
            CheckBoxEncryptPasswordsInThisWorkbook.Checked = CType(ActiveDbWorkbook.EncryptThisWorkbookPasswords, Boolean)
        Else
            CheckBoxEncryptPasswordsInThisWorkbook.CheckState = CheckState.Indeterminate
        End If

        LoadTableViewsOptions()
        CheckBoxHideAdvancedMenuItems.Checked = DbRegistry.HideAdvancedMenuItems


        ' Developer options
        ImageCacheFolder = Path.GetTempPath() & "SaveToDB"

        UpdateDeveloperButtons()

        LocalizationManager.Load(Me)
        DbRegFunctions.SaveRegIniFile()

        ' The upper bound is TabCount because StartTab is one-based.
        If StartTab > 0 AndAlso StartTab <= TabControl.TabCount Then
            TabControl.SelectedIndex = StartTab - 1
        End If
    End Sub

    ''' <summary>
    ''' Mirrors SaveTableViewsOptions field for field, so an option added to one must be added to
    ''' the other.
    ''' </summary>
    Private Sub LoadTableViewsOptions()
        ' Menus & Groups
        CheckBoxShowTableViewsAtDataTab.Checked = TableViews.DvOptions.ShowGroupAtDataTab
        CheckBoxShowTableViewsAtViewTab.Checked = TableViews.DvOptions.ShowGroupAtViewTab
        CheckBoxShowTableViewsAtDesignTab.Checked = TableViews.DvOptions.ShowGroupAtDesignTab
        CheckBoxShowTableViewsContextMenu.Checked = TableViews.DvOptions.ShowContextMenu
        CheckBoxShowTableViewsUrlMenu.Checked = TableViews.DvOptions.ShowUrlMenu

        ' Windows
        CheckBoxAutoActivateTableRelatedWindows.Checked = TableViews.DvOptions.AutoActivateTableRelatedWindows
        CheckBoxAutoArrangeWindows.Checked = TableViews.DvOptions.AutoArrangeWindows
        CheckBoxAutoHideTaskbarMdiWindows.Checked = TableViews.DvOptions.AutoHideTaskbarMdiWindows
        ' Version is compared as text, so for "16.0" the three window options are disabled. They
        ' keep their loaded values, so SaveTableViewsOptions writes them back unchanged.
        If Application.Version >= "15.0" Then
            CheckBoxAutoActivateTableRelatedWindows.Enabled = False
            CheckBoxAutoArrangeWindows.Enabled = False
            CheckBoxAutoHideTaskbarMdiWindows.Enabled = False
        End If

        ' Advanced Features
        CheckBoxDoubleClickCalendar.Checked = TableViews.DvOptions.ShowDoubleClickCalendar
        CheckBoxPivotTableDoubleClick.Checked = TableViews.DvOptions.ShowDoubleClickPivot
        CheckBoxAutoFilterRow.Checked = TableViews.DvOptions.AutoFilterRow
        CheckBoxAutoOpenLastFile.Checked = TableViews.DvOptions.AutoOpenLastFile
    End Sub

    Private Sub SaveTableViewsOptions()
        ' Menus & Groups
        TableViews.DvOptions.ShowGroupAtDataTab = CheckBoxShowTableViewsAtDataTab.Checked
        TableViews.DvOptions.ShowGroupAtViewTab = CheckBoxShowTableViewsAtViewTab.Checked
        TableViews.DvOptions.ShowGroupAtDesignTab = CheckBoxShowTableViewsAtDesignTab.Checked
        TableViews.DvOptions.ShowContextMenu = CheckBoxShowTableViewsContextMenu.Checked
        TableViews.DvOptions.ShowUrlMenu = CheckBoxShowTableViewsUrlMenu.Checked

        ' Windows
        TableViews.DvOptions.AutoActivateTableRelatedWindows = CheckBoxAutoActivateTableRelatedWindows.Checked
        TableViews.DvOptions.AutoArrangeWindows = CheckBoxAutoArrangeWindows.Checked
        TableViews.DvOptions.AutoHideTaskbarMdiWindows = CheckBoxAutoHideTaskbarMdiWindows.Checked

        ' Advanced Features
        TableViews.DvOptions.ShowDoubleClickCalendar = CheckBoxDoubleClickCalendar.Checked
        TableViews.DvOptions.ShowDoubleClickPivot = CheckBoxPivotTableDoubleClick.Checked
        TableViews.DvOptions.AutoFilterRow = CheckBoxAutoFilterRow.Checked
        TableViews.DvOptions.AutoOpenLastFile = CheckBoxAutoOpenLastFile.Checked

        ' Runs after every DvOptions field is set, so the ribbon reload sees the complete new set
        ' of options.
        TableViews.DvExcelEvents.DvRibbonUpdate.ReloadOptions()
    End Sub

    Private Sub ButtonCancel_Click(sender As Object, e As EventArgs) _
        Handles ButtonCancel.Click

        Me.Close()
    End Sub

    Private Sub ButtonOK_Click(sender As Object, e As EventArgs) _
        Handles ButtonOK.Click

        SaveOptions()
        Me.Close()
    End Sub


    ''' <summary>
    ''' Shared by all three numeric boxes. Printable non-digits are dropped, while control
    ''' characters such as Backspace still reach the box.
    ''' </summary>
    Private Sub TextBoxTimeout_KeyPress(sender As Object, e As KeyPressEventArgs) _
         Handles TextBoxParameterHistoryLimit.KeyPress,
                 TextBoxConnectionTimeout.KeyPress,
                 TextBoxCommandTimeout.KeyPress

        If Not Char.IsDigit(e.KeyChar) And Not Char.IsControl(e.KeyChar) Then e.Handled = True

    End Sub

#Region "Developer Options"

    Private Sub UpdateDeveloperButtons()
        ' All developer buttons are derived from the active workbook, so this runs after every
        ' action that changes its sheets.
        Dim activeWorkbook As Excel.Workbook = Application.ActiveWorkbook
        Dim b As Boolean = (activeWorkbook IsNot Nothing)
        ' AndAlso stops before activeWorkbook is touched when it is Nothing, so with no workbook
        ' every button that depends on ButtonRemoveSheets is disabled too.
        ButtonAddSheets.Enabled = b AndAlso Not activeWorkbook.AddInEnabled
        ButtonRemoveSheets.Enabled = b AndAlso activeWorkbook.AddInEnabled
        ButtonShowSheets.Enabled =
            ButtonRemoveSheets.Enabled AndAlso Not DbSheets.Show(activeWorkbook)
        ButtonHideSheets.Enabled =
            ButtonRemoveSheets.Enabled AndAlso DbSheets.Show(activeWorkbook)
        ButtonCleanSheets.Enabled = ButtonRemoveSheets.Enabled
        ButtonEnableSqlDebug.Enabled =
            ButtonRemoveSheets.Enabled AndAlso Not DbSheets.SqlDebugEnabled(activeWorkbook)
        ButtonDisableSqlDebug.Enabled =
            ButtonRemoveSheets.Enabled AndAlso DbSheets.SqlDebugEnabled(activeWorkbook)
        Try
            ' Any exception from the folder check is swallowed, leaving the button in its previous
            ' state.
            ButtonCleanImageCache.Enabled = Directory.Exists(ImageCacheFolder) AndAlso Directory.GetFiles(ImageCacheFolder).Length > 0
        Catch ex As Exception

        End Try
    End Sub

    Private Sub ButtonEnableFunctionality_Click(sender As Object, e As EventArgs) _
        Handles ButtonAddSheets.Click

        Dim activeWorkbook As Excel.Workbook = Application.ActiveWorkbook
        ' Newly inserted config sheets start hidden; ButtonShowSheets reveals them.
        DbSheets.Insert(activeWorkbook)
        DbSheets.Show(activeWorkbook) = False

        UpdateDeveloperButtons()
    End Sub

    Private Sub ButtonDisableFunctionality_Click(sender As Object, e As EventArgs) _
        Handles ButtonRemoveSheets.Click

        ' DefaultButton2 makes No the default, and because only Yes proceeds, both No and Cancel
        ' leave the workbook unchanged.
        If MsgBox(LocalizationManager.GetString("This action will delete all data of the SaveToDB Add-In\r\nin this workbook.\r\n\r\nAre you sure?"),
                  MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Exclamation Or MsgBoxStyle.DefaultButton2) = MsgBoxResult.Yes Then

            DbSheets.Remove(Application.ActiveWorkbook)
            UpdateDeveloperButtons()
        End If
    End Sub

    Private Sub ButtonShowSheets_Click(sender As Object, e As EventArgs) _
        Handles ButtonShowSheets.Click

        DbSheets.Show(Application.ActiveWorkbook) = True
        UpdateDeveloperButtons()
    End Sub

    Private Sub ButtonHideSheets_Click(sender As Object, e As EventArgs) _
        Handles ButtonHideSheets.Click

        DbSheets.Show(Application.ActiveWorkbook) = False
        UpdateDeveloperButtons()
    End Sub

    Private Sub ButtonCleanSheets_Click(sender As Object, e As EventArgs) _
        Handles ButtonCleanSheets.Click

        If MsgBox(LocalizationManager.GetString(
                  "This action will clear most of SaveToDB config data in this workbook.\r\n" &
                  "\r\nYou can reload the most of them from a database later.\r\n" &
                  "\r\nAre you sure?"),
                  MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Exclamation Or MsgBoxStyle.DefaultButton2) = MsgBoxResult.Yes Then

            Dim activeWorkbook As Excel.Workbook = Application.ActiveWorkbook

            ' Screen updating is turned off for the rebuild, and the Finally block turns it back
            ' on even if the removal, insertion or callback throws.
            Application.ScreenUpdatingLogged("DbApplication.CleanWorkbook", False)

            Try
                ' Visibility is captured before Remove so the re-inserted sheets keep the state
                ' the user had.
                Dim show As Boolean = DbSheets.Show(activeWorkbook)
                DbSheets.Remove(activeWorkbook)
                DbSheets.Insert(activeWorkbook)
                DbSheets.Show(activeWorkbook) = show

                ' The cleanup callback runs on the workbook's data sheets only after the config
                ' sheets have been recreated.
                _CleanDataSheets(activeWorkbook)

            Finally
                Application.ScreenUpdatingLogged("DbApplication.CleanWorkbook", True)
            End Try
        End If
    End Sub

    Private Sub ButtonTurnOnSqlDebug_Click(sender As Object, e As EventArgs) _
        Handles ButtonEnableSqlDebug.Click

        DbSheets.SqlDebugEnabled(Application.ActiveWorkbook) = True
        UpdateDeveloperButtons()
    End Sub

    Private Sub ButtonTurnOffSqlDebug_Click(sender As Object, e As EventArgs) _
        Handles ButtonDisableSqlDebug.Click

        DbSheets.SqlDebugEnabled(Application.ActiveWorkbook) = False
        UpdateDeveloperButtons()
    End Sub

    Private Sub ButtonOpenHomeDirectory_Click(sender As Object, e As EventArgs) _
        Handles ButtonOpenHomeDirectory.Click

        ' CodeBase is a file URI; LocalPath turns it into a file system path, and the folder
        ' holding the assembly is opened with the shell.
        Dim uri As New Uri(Assembly.GetExecutingAssembly().CodeBase)
        Process.Start(Path.GetDirectoryName(uri.LocalPath))
    End Sub

    ''' <summary>
    ''' Set in Form_Load and read by UpdateDeveloperButtons; ButtonCleanImageCache_Click builds the
    ''' same path itself.
    ''' </summary>
    Private ImageCacheFolder As String

    Private Sub ButtonCleanImageCache_Click(sender As Object, e As EventArgs) _
        Handles ButtonCleanImageCache.Click

        Dim folder As String = Path.GetTempPath() & "SaveToDB"

        Try
            Dim counter As Integer = 0
            If Directory.Exists(folder) Then
                ' Only top-level files are deleted. The first failing deletion jumps to the Catch
                ' block, so the remaining files, the count message and the button refresh are
                ' skipped.
                For Each filePath In Directory.GetFiles(folder)
                    File.Delete(filePath)
                    counter += 1
                Next
            End If
            ' The counter fills the {0} placeholder; with no folder or no files, it reports 0.
            MsgBox(LocalizationManager.GetString("{0} files have been deleted", counter), MsgBoxStyle.Information)
            UpdateDeveloperButtons()

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Friend Delegate Sub CleanDataSheetsDelegate(wb As Excel.Workbook)

    ''' <summary>
    ''' Maps the selected tab to a help topic ID; any tab other than the two named ones gets the
    ''' general topic.
    ''' </summary>
    Private Function GetTopicID() As String
        Select Case TabControl.SelectedTab.Name
            Case "TabPageCommonOptions"
                Return "1011"
            Case "TabPageDeveloperOptions"
                Return "1012"
            Case Else
                Return "1002"
        End Select
    End Function

#End Region

#Region "Help"

    Private Sub Form_HelpButtonClicked(sender As Object, e As ComponentModel.CancelEventArgs) _
        Handles Me.HelpButtonClicked

        AppHelp.ShowHelp(Nothing, HelpNavigator.TopicId, GetTopicID())
        ' Cancel suppresses the form's default context-help mode, so only the help topic is shown.
        e.Cancel = True
    End Sub

    Private Sub Form_HelpRequested(sender As Object, hlpevent As HelpEventArgs) _
        Handles Me.HelpRequested

        AppHelp.ShowHelp(Nothing, HelpNavigator.TopicId, GetTopicID())
        ' Marking the event handled stops it from propagating to parent controls.
        hlpevent.Handled = True
    End Sub

    Private Sub ButtonHelp_Click(sender As Object, e As EventArgs) _
        Handles ButtonHelp.Click

        AppHelp.ShowHelp(Nothing, HelpNavigator.TopicId, GetTopicID())
    End Sub

#End Region


End Class
End Namespace
