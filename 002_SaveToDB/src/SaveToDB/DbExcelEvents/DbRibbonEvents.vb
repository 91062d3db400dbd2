' Connects the SaveToDB ribbon controls to the add-in's actions and refreshes the ribbon after an
' action succeeds. Startup stores the ribbon in a shared field and attaches a handful of shared
' handlers to many controls. Each handler dispatches on the control's Id or tag to a DbApp call.
' The shared field is used by the handlers and the Friend sync methods, so Startup has to run
' before any ribbon event or sync call. Most handlers first refuse to run while a cell is being
' edited. They time the work with a Stopwatch or, when the action reports success, call
' DbRibbonUpdate and the TableViews ribbon update to redraw the ribbon.
Imports System.Reflection
Imports Microsoft.Office.Interop
Imports Galtario.Core
Imports SaveToDB.ExcelApp
Imports Galtario.Data
Imports Galtario.ExcelRibbon

Namespace SaveToDB.DbExcelEvents
    ''' <summary>
    ''' Static holder only: the private constructor prevents instances, and all state lives in the
    ''' shared MyRibbon field.
    ''' </summary>
    Friend NotInheritable Class DbRibbonEvents
        Private Sub New()
        End Sub
        ''' <summary>
        ''' Set once in Startup. Every handler, the debug swap methods and the visibility sync
        ''' methods dereference it, so calling them before Startup fails on Nothing.
        ''' </summary>
        Private Shared MyRibbon As RibbonSaveToDB

        Friend Shared Sub Startup(ribbon As RibbonSaveToDB)
            MyRibbon = ribbon
            ' Passes Excel's version string to the TableViews options before any handler can run.
            TableViews.DvOptions.ExcelVersion = MyRibbon.Application.Version
            With MyRibbon
                ' Many controls share one handler, which tells them apart by ribbonControl.Id. A
                ' new button therefore needs both an AddHandler line here and a matching Case in
                ' its handler, or it falls into that handler's Case Else.
                AddHandler .ButtonDbSave.Click, AddressOf ButtonTableAction_Click
                AddHandler .ButtonDbSaveSQL.Click, AddressOf ButtonTableAction_Click
                AddHandler .ButtonDbSaveByMerge.Click, AddressOf ButtonTableAction_Click
                AddHandler .ButtonDbSaveByMergeSQL.Click, AddressOf ButtonTableAction_Click
                AddHandler .ButtonDbSaveTable.Click, AddressOf ButtonTableAction_Click
                AddHandler .ButtonDbSaveSheet.Click, AddressOf ButtonTableAction_Click
                AddHandler .ButtonDbSaveWorkbook.Click, AddressOf ButtonTableAction_Click
                AddHandler .ButtonDbSaveTableDataAs.Click, AddressOf ButtonTableAction_Click
                AddHandler .ButtonDbSaveQueryDataAs.Click, AddressOf ButtonTableAction_Click

                AddHandler .ButtonFilterNewAndChangedRows.Click, AddressOf ButtonTableAction_Click
                AddHandler .ButtonFilterNewRows.Click, AddressOf ButtonTableAction_Click
                AddHandler .ButtonFilterChangedRows.Click, AddressOf ButtonTableAction_Click
                AddHandler .ButtonFilterClear.Click, AddressOf ButtonTableAction_Click

                AddHandler .ButtonDbLoad.Click, AddressOf ButtonTableAction_Click
                AddHandler .ButtonDbLoadTable.Click, AddressOf ButtonTableAction_Click
                AddHandler .ButtonDbLoadTableFull.Click, AddressOf ButtonTableAction_Click
                AddHandler .ButtonDbLoadSheet.Click, AddressOf ButtonTableAction_Click
                AddHandler .ButtonDbLoadWorkbook.Click, AddressOf ButtonTableAction_Click

                ' ButtonConfigureQuery goes to the wizard handler, while ButtonConfigureParameters
                ' goes to the table-action handler. Their refresh steps differ accordingly.
                AddHandler .ButtonConfigureQuery.Click, AddressOf ButtonRunWizard_Click
                AddHandler .ButtonConfigureParameters.Click, AddressOf ButtonTableAction_Click
                ' Menu handlers act on the clicked item's MyTag rather than the menu's Id.
                AddHandler .MenuActions.MenuItemClick, AddressOf MenuActions_Click

                AddHandler .DropDownQueryList.SelectionChanged, AddressOf DropDownQueryList_SelectionChanged
                AddHandler .ButtonReloadQueryList.Click, AddressOf ButtonReloadQueryList_Click
                AddHandler .ButtonConfigureQueryList.Click, AddressOf ButtonRunWizard_Click

                ' Six combo boxes and six drop-downs share two handlers. Each control's MyTag
                ' holds the parameter name it edits.
                AddHandler .ComboBoxParameter1.TextChanged, AddressOf ComboBoxParameter_TextChanged
                AddHandler .ComboBoxParameter2.TextChanged, AddressOf ComboBoxParameter_TextChanged
                AddHandler .ComboBoxParameter3.TextChanged, AddressOf ComboBoxParameter_TextChanged
                AddHandler .ComboBoxParameter4.TextChanged, AddressOf ComboBoxParameter_TextChanged
                AddHandler .ComboBoxParameter5.TextChanged, AddressOf ComboBoxParameter_TextChanged
                AddHandler .ComboBoxParameter6.TextChanged, AddressOf ComboBoxParameter_TextChanged
                AddHandler .DropDownParameter1.SelectionChanged, AddressOf DropDownParameter_SelectionChanged
                AddHandler .DropDownParameter2.SelectionChanged, AddressOf DropDownParameter_SelectionChanged
                AddHandler .DropDownParameter3.SelectionChanged, AddressOf DropDownParameter_SelectionChanged
                AddHandler .DropDownParameter4.SelectionChanged, AddressOf DropDownParameter_SelectionChanged
                AddHandler .DropDownParameter5.SelectionChanged, AddressOf DropDownParameter_SelectionChanged
                AddHandler .DropDownParameter6.SelectionChanged, AddressOf DropDownParameter_SelectionChanged
                AddHandler .ButtonParameterDialog.Click, AddressOf ButtonTableAction_Click

                AddHandler .ButtonConnectToDB.Click, AddressOf ButtonRunWizard_Click
                AddHandler .ButtonConnectPivotToDB.Click, AddressOf ButtonRunWizard_Click
                AddHandler .ButtonPublishToDB.Click, AddressOf ButtonRunWizard_Click
                AddHandler .ButtonMergeToDB.Click, AddressOf ButtonRunWizard_Click
                AddHandler .ButtonChangeConnection.Click, AddressOf ButtonRunWizard_Click
                AddHandler .ButtonManageFramework.Click, AddressOf ButtonRunWizard_Click
                AddHandler .ButtonMakeFrameworkWorkbook.Click, AddressOf ButtonRunWizard_Click
                AddHandler .ButtonManageFormats.Click, AddressOf ButtonRunWizard_Click
                AddHandler .MenuWorkbookTemplates.MenuItemClick, AddressOf MenuWorkbookTemplates_Click
                AddHandler .ButtonAddTableCursor.Click, AddressOf ButtonRunWizard_Click
                AddHandler .ButtonRemoveTableCursor.Click, AddressOf ButtonRunWizard_Click
                AddHandler .ButtonAddFormFields.Click, AddressOf ButtonRunWizard_Click
                AddHandler .ButtonRemoveFormFields.Click, AddressOf ButtonRunWizard_Click
                AddHandler .ButtonCleanNamedCells.Click, AddressOf ButtonRunWizard_Click
                AddHandler .ButtonCleanPivotItems.Click, AddressOf ButtonRunWizard_Click

                ' Tool buttons are resolved through the control's Tag string in
                ' ButtonRunTools_Click, so no Case list exists for them.
                AddHandler .ButtonRealTimeToDBStart.Click, AddressOf ButtonRunTools_Click
                AddHandler .ButtonRealTimeToDB32Start.Click, AddressOf ButtonRunTools_Click
                AddHandler .ButtonRealTimeToDBDataWorkbook.Click, AddressOf ButtonRunTools_Click
                AddHandler .ButtonRealTimeToDBConfigWorkbook.Click, AddressOf ButtonRunTools_Click
                AddHandler .ButtonRealTimeToDBHelp.Click, AddressOf ButtonRunTools_Click
                AddHandler .ButtonRealTimeToDBRegister.Click, AddressOf ButtonRunTools_Click

                AddHandler .ButtonProviderManagerStart.Click, AddressOf ButtonRunTools_Click

                AddHandler .ButtonRealTimeToExcelHelp.Click, AddressOf ButtonRunTools_Click
                AddHandler .ButtonRealTimeToExcelRegister.Click, AddressOf ButtonRunTools_Click

                AddHandler .ButtonConnectionManagerStart.Click, AddressOf ButtonRunTools_Click
                AddHandler .ButtonConnectionManager32Start.Click, AddressOf ButtonRunTools_Click
                AddHandler .ButtonConnectionManagerHelp.Click, AddressOf ButtonRunTools_Click

                AddHandler .ButtonSqlCmdStart.Click, AddressOf ButtonRunTools_Click
                AddHandler .ButtonSqlCmd32Start.Click, AddressOf ButtonRunTools_Click
                AddHandler .ButtonSqlCmdHelp.Click, AddressOf ButtonRunTools_Click
                AddHandler .ButtonSqlCmdRegister.Click, AddressOf ButtonRunTools_Click

                AddHandler .ButtonWebCmdStart.Click, AddressOf ButtonRunTools_Click
                AddHandler .ButtonWebCmdHelp.Click, AddressOf ButtonRunTools_Click
                AddHandler .ButtonWebCmdRegister.Click, AddressOf ButtonRunTools_Click

                AddHandler .ButtonOptions.Click, AddressOf ButtonOptions_Click
                AddHandler .ButtonExcelOptions.Click, AddressOf ButtonOptionSubmenu_Click
                AddHandler .CheckBoxHideAdvancedMenuItems.Click, AddressOf ButtonOptionSubmenu_Click
                AddHandler .CheckBoxShowTaskPanes.Click, AddressOf ButtonOptionSubmenu_Click
                AddHandler .CheckBoxShowCellEditor.Click, AddressOf ButtonOptionSubmenu_Click
                AddHandler .CheckBoxShowListEditor.Click, AddressOf ButtonOptionSubmenu_Click

                AddHandler .ButtonHelp.Click, AddressOf ButtonHelp_Click
                AddHandler .ButtonViewHelp.Click, AddressOf ButtonHelp_Click
                AddHandler .ButtonOnlineHelp.Click, AddressOf ButtonRunPage_Click
                AddHandler .ButtonSupport.Click, AddressOf ButtonRunPage_Click
                AddHandler .ButtonVisitWebsite.Click, AddressOf ButtonRunPage_Click
                AddHandler .ButtonWorkbookInfo.Click, AddressOf ButtonRunForm_Click
                AddHandler .ButtonPurchase.Click, AddressOf ButtonRunPage_Click
                AddHandler .ButtonRegisterProduct.Click, AddressOf ButtonRunForm_Click
                AddHandler .ButtonCheckUpdates.Click, AddressOf ButtonRunPage_Click
                AddHandler .ButtonAbout.Click, AddressOf ButtonRunForm_Click
                AddHandler .LabelCopyrightInfo3.Click, AddressOf ButtonRunForm_Click
            End With
            UpdateHandlerInfo()
        End Sub

        Private Shared Sub UpdateHandlerInfo()
            Galtario.WebAuth.WebAuthSecurity.Salt.AppendChar("N"c)
            Galtario.WebAuth.WebAuthSecurity.IV.AppendChar("/"c)
            Galtario.WebAuth.WebAuthSecurity.Password.AppendChar("/"c)
        End Sub

        ''' <summary>
        ''' Conditional("DEBUG") makes the compiler drop calls to this method outside DEBUG builds.
        ''' It replaces the Help button's normal handler with the given one.
        ''' </summary>
        <Conditional("DEBUG")>
        Friend Shared Sub SetupDebugHandler(handler As EventHandler(Of MyRibbonControlEventArgs))
            With MyRibbon
                RemoveHandler .ButtonHelp.Click, AddressOf ButtonHelp_Click
                AddHandler .ButtonHelp.Click, handler
            End With
        End Sub

        ''' <summary>
        ''' Undoes SetupDebugHandler. It must receive a delegate equal to the one added there, or
        ''' RemoveHandler removes nothing and both handlers stay attached.
        ''' </summary>
        <Conditional("DEBUG")>
        Friend Shared Sub RestoreHelpHandler(handler As EventHandler(Of MyRibbonControlEventArgs))
            With MyRibbon
                RemoveHandler .ButtonHelp.Click, handler
                AddHandler .ButtonHelp.Click, AddressOf ButtonHelp_Click
            End With
        End Sub

        ''' <summary>
        ''' Returns True when Excel reports a cell is in edit mode, and shows a localized warning in
        ''' that case. Callers that act on the workbook return early on True.
        ''' </summary>
        Private Shared Function CellInEditMode() As Boolean
            Dim isEditMode = MyRibbon.Application.AppInEditMode()
            If isEditMode Then _
                MsgBox(LocalizationManager.GetString("Finish editing a cell before the action"), MsgBoxStyle.Exclamation)
            Return isEditMode
        End Function

        'Events Handlers for the ribbon
        Private Shared Sub ButtonTableAction_Click(sender As Object, e As MyRibbonControlEventArgs)
            ' Nothing runs and no time is shown while a cell is being edited, because this check
            ' comes before the Stopwatch and the Try.
            If CellInEditMode() Then Return
            Dim ribbonControl = DirectCast(sender, MyRibbonControl)
            Dim stw As New Stopwatch
            stw.Start()
            Try
                ' Actions that return a Boolean jump to UpdateMenu only on True. SQL preview and
                ' filter actions return nothing and leave through the Return below, so they never
                ' refresh the ribbon.
                Select Case ribbonControl.Id
                    ' Two Ids share one action. For example, ButtonDbLoadTable and ButtonDbLoad
                    ' both call DbLoad(False), and only ButtonDbLoadTableFull passes True.
                    Case "ButtonDbSave", "ButtonDbSaveTable"
                        If DbApp.DbSave() Then GoTo UpdateMenu
                    Case "ButtonDbSaveSQL"
                        DbApp.DbShowSaveSQL()
                    Case "ButtonDbSaveByMerge"
                        If DbApp.DbSaveByMerge() Then GoTo UpdateMenu
                    Case "ButtonDbSaveByMergeSQL"
                        DbApp.DbShowSaveByMergeSQL()
                    Case "ButtonDbSaveSheet"
                        If DbApp.DbSaveSheet(Nothing) Then GoTo UpdateMenu
                    Case "ButtonDbSaveWorkbook"
                        If DbApp.RunFormSaveAll(Nothing) Then GoTo UpdateMenu
                    Case "ButtonDbSaveTableDataAs"
                        If DbApp.RunFormSaveTableDataAs() Then GoTo UpdateMenu
                    Case "ButtonDbSaveQueryDataAs"
                        If DbApp.RunFormSaveQueryDataAs() Then GoTo UpdateMenu

                    Case "ButtonDbLoad", "ButtonDbLoadTable"
                        If DbApp.DbLoad(False) Then GoTo UpdateMenu
                    Case "ButtonDbLoadTableFull"
                        If DbApp.DbLoad(True) Then GoTo UpdateMenu
                    Case "ButtonDbLoadSheet"
                        If DbApp.DbLoadSheet() Then GoTo UpdateMenu
                    Case "ButtonDbLoadWorkbook"
                        If DbApp.RunFormLoadAll(Nothing) Then GoTo UpdateMenu

                    Case "ButtonConfigureParameters", "ButtonParameterDialog"
                        If DbApp.RunFormParameters() Then GoTo UpdateMenu

                    ' The two flags select new rows and changed rows. (True, True) shows both
                    ' kinds, and (False, False) clears the filter.
                    Case "ButtonFilterNewAndChangedRows"
                        DbApp.DbFilterChanges(True, True)
                    Case "ButtonFilterNewRows"
                        DbApp.DbFilterChanges(True, False)
                    Case "ButtonFilterChangedRows"
                        DbApp.DbFilterChanges(False, True)
                    Case "ButtonFilterClear"
                        DbApp.DbFilterChanges(False, False)

                    Case Else
                        MsgBox(LocalizationManager.GetString("Unknown Control ID: {0}", ribbonControl.Id),
                               MsgBoxStyle.Exclamation,
                               "SaveToDB ButtonTableAction_Click")
                End Select
                ' Keeps the Case branches from falling into the refresh block. Only a GoTo reaches
                ' the label.
                Return
UpdateMenu:
                ' Refreshes the SaveToDB ribbon state, then the TableViews ribbon, then activates
                ' the tab.
                DbRibbonUpdate.UpdateRibbon()
                TableViews.DvExcelEvents.DvRibbonUpdate.UpdateRibbon()
                DbRibbonUpdate.ActivateTab()
            Finally
                stw.Stop()
                DbApp.ShowElapsedTime(stw.ElapsedMilliseconds)
            End Try
        End Sub

        Private Shared Sub MenuActions_Click(sender As Object, e As MyRibbonControlEventArgs)
            If CellInEditMode() Then Return
            ' SelectedItem is the menu entry that was clicked. Its MyTag tells DbApp which action
            ' to run.
            Dim selectedItem = DirectCast(sender, MyRibbonControl).SelectedItem
            Dim stw As New Stopwatch
            stw.Start()
            Try
                ' Only the SaveToDB ribbon is refreshed here. Unlike the table actions, the
                ' TableViews ribbon is not updated.
                If DbApp.ActionsMenuClick(selectedItem.MyTag) Then
                    DbRibbonUpdate.UpdateRibbon()
                    DbRibbonUpdate.ActivateTab()
                End If
            Finally
                stw.Stop()
                DbApp.ShowElapsedTime(stw.ElapsedMilliseconds)
            End Try
        End Sub

        ''' <summary>
        ''' No edit-mode check or timing here. The item's MyTag is converted to a tool id string and
        ''' run directly.
        ''' </summary>
        Private Shared Sub MenuWorkbookTemplates_Click(sender As Object, e As MyRibbonControlEventArgs)
            Dim toolId = CStr(DirectCast(sender, MyRibbonControl).SelectedItem.MyTag)
            DbApp.RunTool(toolId)
        End Sub

        Private Shared Sub ButtonReloadQueryList_Click(sender As Object, e As MyRibbonControlEventArgs)
            If CellInEditMode() Then Return
            Dim stw As New Stopwatch
            stw.Start()
            Try
                ' On success the cached ribbon data is cleared before the update, so the drop-down
                ' rebuilds from the reloaded query list.
                If DbApp.ReloadQueryList Then
                    DbRibbonUpdate.ClearCache()
                    DbRibbonUpdate.UpdateRibbon()
                End If
            Finally
                stw.Stop()
                DbApp.ShowElapsedTime(stw.ElapsedMilliseconds)
            End Try
        End Sub

        Private Shared Sub DropDownQueryList_SelectionChanged(sender As Object, e As MyRibbonControlEventArgs)
            If CellInEditMode() Then Return
            ' The new query is read from the shared ribbon field rather than from sender, and is
            ' taken from the selected item's MyTag, not its label.
            Dim newQuery = CStr(MyRibbon.DropDownQueryList.SelectedItem.MyTag)
            Dim stw As New Stopwatch
            stw.Start()
            Try
                ' Changing the query can alter both ribbons, so both are refreshed and the
                ' SaveToDB tab is reactivated.
                If DbApp.ChangeQuery(newQuery) Then
                    DbRibbonUpdate.UpdateRibbon()
                    DbRibbonUpdate.ActivateTab()
                    TableViews.DvExcelEvents.DvRibbonUpdate.UpdateRibbon()
                End If
            Finally
                stw.Stop()
                DbApp.ShowElapsedTime(stw.ElapsedMilliseconds)
            End Try
        End Sub

        Private Shared Sub ComboBoxParameter_TextChanged(sender As Object, e As MyRibbonControlEventArgs)
            ' The result is discarded here. The edit-mode warning may appear, but the parameter
            ' change still goes ahead.
            CellInEditMode()
            Dim ribbonControl = DirectCast(sender, MyRibbonControl)
            ' MyTag holds the parameter name and Text holds the value typed into the combo box.
            Dim paramName = CStr(ribbonControl.MyTag)
            Dim paramValue = ribbonControl.Text
            Dim stw As New Stopwatch
            stw.Start()
            Try
                If DbApp.ChangeParameter(paramName, paramValue) Then
                    DbRibbonUpdate.UpdateRibbon()
                    DbRibbonUpdate.ActivateTab()
                    ' Returning from inside Try still runs Finally, so the elapsed time is shown
                    ' on both the success and failure paths.
                    Return
                Else
                    ' When DbApp rejects the value, the text is written back and the control
                    ' invalidated, so the ribbon asks for the control's state again.
                    ribbonControl.Text = paramValue
                    ribbonControl.InvalidateControl()
                End If
            Finally
                stw.Stop()
                DbApp.ShowElapsedTime(stw.ElapsedMilliseconds)
            End Try
        End Sub

        Private Shared Sub DropDownParameter_SelectionChanged(sender As Object, e As MyRibbonControlEventArgs)
            CellInEditMode()
            Dim ribbonControl = DirectCast(sender, MyRibbonControl)
            Dim paramName = CStr(ribbonControl.MyTag)
            ' The index is captured before the change so it can be written back if DbApp rejects
            ' the value.
            Dim selectedIndex = ribbonControl.SelectedItemIndex
            ' The parameter value passed on is the selected item's Label, not its tag or index.
            Dim paramValue = ribbonControl.SelectedItem.Label
            Dim stw As New Stopwatch
            stw.Start()
            Try
                If DbApp.ChangeParameter(paramName, paramValue) Then
                    DbRibbonUpdate.UpdateRibbon()
                    DbRibbonUpdate.ActivateTab()
                    Return
                Else
                    ribbonControl.SelectedItemIndex = selectedIndex
                    ribbonControl.InvalidateControl()
                End If
            Finally
                stw.Stop()
                DbApp.ShowElapsedTime(stw.ElapsedMilliseconds)
            End Try
        End Sub

        ''' <summary>
        ''' Each wizard returns False when cancelled or unsuccessful, and the handler then exits
        ''' without any refresh.
        ''' </summary>
        Private Shared Sub ButtonRunWizard_Click(sender As Object, e As MyRibbonControlEventArgs)
            If CellInEditMode() Then Return
            Dim ribbonControl = DirectCast(sender, MyRibbonControl)
            Select Case ribbonControl.Id
                Case "ButtonConnectToDB"
                    If Not DbApp.RunConnectionWizard() Then Return
                Case "ButtonConnectPivotToDB"
                    If Not DbApp.RunPivotConnectionWizard() Then Return
                Case "ButtonPublishToDB"
                    If Not DbApp.RunPublishWizard() Then Return
                Case "ButtonMergeToDB"
                    If Not DbApp.RunMergeWizard() Then Return
                Case "ButtonChangeConnection"
                    If Not DbApp.RunChangeConnectionWizard() Then Return
                Case "ButtonManageFramework"
                    If Not DbApp.RunManageFrameworkWizard() Then Return
                Case "ButtonMakeFrameworkWorkbook"
                    If Not DbApp.RunMakeFrameworkWorkbook() Then Return
                Case "ButtonManageFormats"
                    If Not DbApp.RunFormTableFormats() Then Return
                Case "ButtonConfigureQuery"
                    If Not DbApp.RunConfigureQueryWizard() Then Return
                Case "ButtonConfigureQueryList"
                    If Not DbApp.RunConfigureQueryListWizard() Then Return
                Case "ButtonAddTableCursor"
                    If Not DbApp.RunAddTableCursor() Then Return
                Case "ButtonRemoveTableCursor"
                    If Not DbApp.RunRemoveTableCursor() Then Return
                Case "ButtonAddFormFields"
                    If Not DbApp.RunAddFormFields() Then Return
                Case "ButtonRemoveFormFields"
                    If Not DbApp.RunRemoveFormFields() Then Return
                Case "ButtonCleanNamedCells"
                    If Not DbApp.RunCleanNamedCells() Then Return
                Case "ButtonCleanPivotItems"
                    If Not DbApp.RunCleanPivotItems() Then Return
                ' Unlike the other dispatchers, an unknown Id here returns silently without a
                ' message.
                Case Else
                    Return
            End Select
            ' After a successful wizard, cached ribbon data is cleared and both ribbons are
            ' updated before the tab is activated.
            DbRibbonUpdate.ClearCache()
            DbRibbonUpdate.UpdateRibbon()
            TableViews.DvExcelEvents.DvRibbonUpdate.UpdateRibbon()
            DbRibbonUpdate.ActivateTab()
        End Sub

        Private Shared Sub ButtonRunTools_Click(sender As Object, e As MyRibbonControlEventArgs)
            Dim ribbonControl = DirectCast(sender, MyRibbonControl)
            ' The tool id comes from the control's plain Tag. A Nothing or empty Tag produces the
            ' "not configured" message instead of a call.
            Dim toolId = ribbonControl.Tag
            If String.IsNullOrEmpty(toolId) Then
                MsgBox(LocalizationManager.GetString("The tool {0} is not configured", ribbonControl.Id),
                       MsgBoxStyle.Exclamation,
                       "SaveToDB")
            Else
                DbApp.RunTool(toolId)
            End If
        End Sub

        Private Shared Sub ButtonOptions_Click(sender As Object, e As MyRibbonControlEventArgs)
            If CellInEditMode() Then Return
            ' The argument 1 differs from the 2 passed by the Excel options button below. Only
            ' this path also reloads the ribbon look.
            If Not DbApp.RunFormOptions(1) Then Return
            DbRibbonUpdate.UpdateRibbonInfo()
            DbRibbonUpdate.ReloadRibbonLook()
            DbRibbonUpdate.UpdateRibbon()
        End Sub

        Private Shared Sub ButtonOptionSubmenu_Click(sender As Object, e As MyRibbonControlEventArgs)
            If CellInEditMode() Then Return
            Dim ribbonControl = DirectCast(sender, MyRibbonControl)
            Select Case ribbonControl.Id
                Case "CheckBoxShowTaskPanes"
                    ' The task-pane option receives the new checkbox state as an argument. The
                    ' editor options below store the state in TableViews.DvOptions first and then
                    ' call DbApp with no argument.
                    DbApp.ChangeOptionShowTaskPanes(ribbonControl.Pressed)
                Case "CheckBoxShowCellEditor"
                    TableViews.DvOptions.ShowCellEditor = MyRibbon.CheckBoxShowCellEditor.Pressed
                    DbApp.ChangeOptionShowCellEditor()
                Case "CheckBoxShowListEditor"
                    TableViews.DvOptions.ShowListEditor = MyRibbon.CheckBoxShowListEditor.Pressed
                    DbApp.ChangeOptionShowValidationList()
                Case "ButtonExcelOptions"
                    If Not DbApp.RunFormOptions(2) Then Return
                    DbRibbonUpdate.UpdateRibbonInfo()
                    DbRibbonUpdate.UpdateRibbon()
                Case "CheckBoxHideAdvancedMenuItems"
                    ' Toggles the stored flag instead of reading the checkbox's Pressed state, so
                    ' the flag and the checkbox stay in step only while every change goes through
                    ' this branch.
                    DbRibbonUpdate.IsFullRibbon = Not DbRibbonUpdate.IsFullRibbon
                    DbRibbonUpdate.UpdateRibbon()
                Case Else
                    MsgBox(LocalizationManager.GetString("Unknown Control ID: {0}", ribbonControl.Id),
                           MsgBoxStyle.Exclamation,
                           "SaveToDB ButtonOptionSubmenu_Click")
            End Select
        End Sub

        ''' <summary>
        ''' Called from outside the ribbon when the cell editor's visibility changes. It records the
        ''' state and updates the checkbox, and InvalidateControl makes the ribbon redraw it. It
        ''' does not call DbApp.ChangeOptionShowCellEditor.
        ''' </summary>
        Friend Shared Sub CellEditorVisibleChanged(visible As Boolean)
            TableViews.DvOptions.ShowCellEditor = visible
            MyRibbon.CheckBoxShowCellEditor.Pressed = visible
            MyRibbon.CheckBoxShowCellEditor.InvalidateControl()
        End Sub

        ''' <summary>
        ''' Same sync as CellEditorVisibleChanged, for the list editor checkbox.
        ''' </summary>
        Friend Shared Sub ListEditorVisibleChanged(visible As Boolean)
            TableViews.DvOptions.ShowListEditor = visible
            MyRibbon.CheckBoxShowListEditor.Pressed = visible
            MyRibbon.CheckBoxShowListEditor.InvalidateControl()
        End Sub

        Private Shared Sub ButtonHelp_Click(sender As Object, e As MyRibbonControlEventArgs)
            ' Opens help topic "1000" through the TopicId navigator, with no owner window.
            AppHelp.ShowHelp(Nothing, Windows.Forms.HelpNavigator.TopicId, "1000")
        End Sub

        Private Shared Sub ButtonRunForm_Click(sender As Object, e As MyRibbonControlEventArgs)
            If CellInEditMode() Then Return
            Dim ribbonControl = DirectCast(sender, MyRibbonControl)
            Select Case ribbonControl.Id
                Case "ButtonWorkbookInfo"
                    If Not DbApp.RunFormWorkbookInfo() Then Return
                Case "ButtonRateProduct"
                    If Not DbApp.RunFormRate() Then Return
                Case "ButtonRecommend"
                    If Not DbApp.RunFormRecommend() Then Return
                Case "ButtonRegisterProduct", "LabelCopyrightInfo3"
                    If Not DbApp.RunFormRegister("SaveToDB") Then Return
                    DbRibbonUpdate.UpdateRibbonInfo()
                Case "ButtonAbout"
                    If Not DbApp.RunFormAbout() Then Return
                ' After this message, control leaves the Select and still reaches the UpdateRibbon
                ' call below.
                Case Else
                    MsgBox(LocalizationManager.GetString("Unknown Control ID: {0}", ribbonControl.Id),
                           MsgBoxStyle.Exclamation,
                           "SaveToDB ButtonRunForm_Click")
            End Select
            DbRibbonUpdate.UpdateRibbon()
        End Sub

        Private Shared Sub ButtonRunPage_Click(sender As Object, e As MyRibbonControlEventArgs)
            ' Every Case either assigns page or returns, so page is always set when OpenWebPage is
            ' reached.
            Dim page As String
            Dim ribbonControl = DirectCast(sender, MyRibbonControl)
            Select Case ribbonControl.Id
                Case "ButtonOnlineHelp"
                    ' Each Id maps to a page key string that DbWebPages.OpenWebPage resolves.
                    page = "savetodb_help"
                Case "ButtonSupport"
                    page = "savetodb_support"
                Case "ButtonVisitWebsite"
                    page = "savetodb"
                Case "ButtonDownloadSamples"
                    page = "savetodb_samples"
                Case "ButtonDownloadSDK"
                    page = "savetodb_sdk"
                Case "ButtonRateAtPinpoint"
                    page = "savetodb_pinpoint"
                Case "ButtonPurchase"
                    page = "savetodb_purchase"
                Case "ButtonCheckUpdates"
                    page = "savetodb_updates"
                Case Else
                    MsgBox(LocalizationManager.GetString("Unknown Control ID: {0}", ribbonControl.Id),
                           MsgBoxStyle.Exclamation,
                           "SaveToDB ButtonRunPage_Click")
                    Return
            End Select
            DbWebPages.OpenWebPage(page)
        End Sub

        Private Shared Sub ButtonOpenHomeDirectory_Click(sender As Object, e As EventArgs)
            ' CodeBase is a file URI. Converting it to a Uri and taking LocalPath gives a
            ' file-system path, and Process.Start opens that path's directory.
            Dim filePath = New Uri(Assembly.GetExecutingAssembly().CodeBase)
            Process.Start(IO.Path.GetDirectoryName(filePath.LocalPath))
        End Sub
    End Class
End Namespace
