' Keeps the SaveToDB ribbon's enabled, visible and pressed states in step with Excel's active
' workbook, sheet, selection and the trial or registration status. Startup stores the ribbon
' object and registers the parameterless UpdateRibbon as DbApp's refresh callback; every other
' member works on that stored ribbon, so Startup must run first. UpdateRibbon asks
' DbApp.GetRibbonData what the current sheet supports, then drives the private ChangeState switch
' and rebuilds the query list, parameter and action controls from the results. Shared flags
' (IsRibbonOff, IsDbRibbonOff, RibbonUpdating) and caches (LastListObjectName, LastQueryListKey)
' persist between calls and let selection changes skip a full refresh. Separate routines fill the
' workbook template menu from folders on disk and show external tool menus only when their
' executables are found.
Imports Microsoft.Office.Interop
Imports SaveToDB.ExcelApp
Imports SaveToDB.AppReg
Imports System.IO
Imports Galtario.Core
Imports Galtario.WebAuth
Imports Galtario.ExcelRibbon
Imports Galtario.ExcelCore

Namespace SaveToDB.DbExcelEvents
    ''' <summary>
    ''' Has only Shared members and a private constructor, so it is used as a static helper and
    ''' never instantiated.
    ''' </summary>
    Friend NotInheritable Class DbRibbonUpdate

        ''' <summary>
        ''' Each value is a command passed to ChangeState, which turns it into a batch of control
        ''' changes. No field keeps the current state, so the ribbon controls are the only record of
        ''' it.
        ''' </summary>
        Private Enum RibbonState
            NotRegistered
            WorkbookActivated
            WorkbookDeactivated
            WorksheetIsActive
            WorksheetIsNothing
            ListObjectIsActive
            ListObjectIsNothing
            DbFeaturesEnabled
            DbFeaturesDisabled
            WizardsEnabled
            WizardsDisabled
            FormWizardEnabled
            FormWizardDisabled
            PivotTableIsActive
        End Enum

        Private Shared Property DebugEvents As New BooleanSwitch("DebugDbRibbonUpdate", "Debug DbRibbonUpdate")

        ''' <summary>
        ''' Assigned once in Startup. Every other member dereferences it without a null check.
        ''' </summary>
        Private Shared MyRibbon As RibbonSaveToDB

        ''' <summary>
        ''' Private so that no instances can be created.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The checks run in order, so an expired trial (daysLeft = 0) wins even when version is
        ''' negative. For example, version 3 with daysLeft 5 gives the "expires in 5 days" text, and
        ''' the registry value ShowInfoGroup (default True) decides whether the group shows. With
        ''' daysLeft 10 or more, or a negative version with days remaining, the info group is
        ''' hidden.
        ''' </summary>
        Friend Shared Sub ChangeGroupInfo(ByVal version As Integer, ByVal daysLeft As Integer)
            With MyRibbon
                If daysLeft = 0 Then
                    ' Expiry disables every database feature and workbook command through the
                    ' NotRegistered cascade before the notice is shown.
                    ChangeState(RibbonState.NotRegistered, False)
                    .GroupInfo.Visible = True
                    .LabelCopyrightInfo3.Label = " " & LocalizationManager.GetString("Trial period has expired")
                    .LabelCopyrightInfo3.Label &= vbCr & LocalizationManager.GetString("Register SaveToDB")
                ElseIf version < 0 Then
                    .GroupInfo.Visible = False
                ElseIf daysLeft = 1 Then
                    .GroupInfo.Visible = True
                    .LabelCopyrightInfo3.Label = " " & LocalizationManager.GetString("Trial period expires today")
                    .LabelCopyrightInfo3.Label &= vbCr & LocalizationManager.GetString("Register SaveToDB")
                ElseIf daysLeft < 10 Then
                    .GroupInfo.Visible = CBool(DbRegistry.GetValue("ShowInfoGroup", True))
                    .LabelCopyrightInfo3.Label = LocalizationManager.GetString("Trial period expires in {0} days", daysLeft)
                    .LabelCopyrightInfo3.Label &= vbLf & LocalizationManager.GetString("Register SaveToDB")
                Else
                    .GroupInfo.Visible = False
                End If
            End With
        End Sub

        ''' <summary>
        ''' Several states call back into this method to apply a shared sub-state, such as
        ''' FormWizardEnabled or ListObjectIsNothing. Some branches copy the Enabled value of
        ''' another control, so callers must set ButtonDbSave, ButtonDbSaveByMerge,
        ''' ButtonPublishToDB and DropDownQueryList.Enabled before they request those states. The
        ''' invalidate flag only triggers per-control InvalidateControl calls in the list-object and
        ''' form-wizard branches. Other branches rely on the caller invalidating the whole ribbon.
        ''' </summary>
        Private Shared Sub ChangeState(ByVal state As RibbonState, ByVal invalidate As Boolean)
            With MyRibbon
                Select Case state
                    Case RibbonState.WizardsDisabled
                        .ButtonWorkbookInfo.Enabled = False
                        .MenuWizards.Enabled = False
                        .ButtonConnectToDB.Enabled = False
                        .ButtonConnectPivotToDB.Enabled = False
                        .ButtonPublishToDB.Enabled = False
                        .ButtonMergeToDB.Enabled = False
                        .ButtonChangeConnection.Enabled = False
                        .ButtonManageFramework.Enabled = False
                        .ButtonMakeFrameworkWorkbook.Enabled = False
                        .ButtonManageFormats.Enabled = False
                        .MenuAddWindow.Enabled = False
                        ChangeState(RibbonState.FormWizardDisabled, invalidate)
                        .CheckBoxShowTaskPanes.Enabled = False
                        .CheckBoxShowCellEditor.Enabled = False
                        .CheckBoxShowListEditor.Enabled = False
                    Case RibbonState.WizardsEnabled
                        .ButtonWorkbookInfo.Enabled = True
                        .MenuWizards.Enabled = True
                        .ButtonConnectToDB.Enabled = True
                        .ButtonConnectPivotToDB.Enabled = True
                        .ButtonPublishToDB.Enabled = True
                        .ButtonMergeToDB.Enabled = True
                        .ButtonChangeConnection.Enabled = True
                        .ButtonManageFramework.Enabled = True
                        .ButtonMakeFrameworkWorkbook.Enabled = True
                        .ButtonManageFormats.Enabled = True
                        .MenuAddWindow.Enabled = True
                        ChangeState(RibbonState.FormWizardEnabled, invalidate)
                        .CheckBoxShowTaskPanes.Enabled = True
                        .CheckBoxShowCellEditor.Enabled = True
                        .CheckBoxShowListEditor.Enabled = True

                    Case RibbonState.DbFeaturesDisabled
                        ' Save-table and merge-SQL copy whatever ButtonDbSave and
                        ' ButtonDbSaveByMerge currently are. This lets the SQL debug sheet keep
                        ' saving while other database features are off.
                        .ButtonDbSaveTable.Enabled = .ButtonDbSave.Enabled
                        .ButtonDbSaveSQL.Enabled = False
                        .ButtonDbSaveByMergeSQL.Enabled = .ButtonDbSaveByMerge.Enabled
                        .ButtonDbSaveQueryDataAs.Enabled = False
                        .ButtonFilterNewAndChangedRows.Enabled = False
                        .ButtonFilterNewRows.Enabled = False
                        .ButtonFilterChangedRows.Enabled = False
                        .ButtonFilterClear.Enabled = False

                        .ButtonDbLoad.Enabled = False
                        .ButtonDbLoadTable.Enabled = False
                        .ButtonDbLoadTableFull.Enabled = False
                        .ButtonConfigureQuery.Enabled = False
                        .ButtonConfigureParameters.Enabled = False
                        .MenuActions.Visible = False

                        .GroupQueryList.Visible = IsFullRibbon
                        .LabelQueryList.Enabled = False
                        ' Clearing the items makes the next UpdateRibbon pass Nothing as the
                        ' starting query list key, because it reads LastQueryListKey only while
                        ' the dropdown has items.
                        .DropDownQueryList.Items.Clear()
                        .DropDownQueryList.Enabled = False
                        .ButtonReloadQueryList.Enabled = False
                        .ButtonConfigureQueryList.Enabled = False
                        .GroupQueryParameters.Visible = False

                        .CheckBoxShowTaskPanes.Visible = IsFullRibbon
                    Case RibbonState.DbFeaturesEnabled
                        .ButtonDbSaveTable.Enabled = .ButtonDbSave.Enabled
                        .ButtonDbSaveSQL.Enabled = .ButtonDbSave.Enabled
                        .ButtonDbSaveByMergeSQL.Enabled = .ButtonDbSaveByMerge.Enabled
                        .ButtonDbSaveQueryDataAs.Enabled = True

                        ' ButtonDbLoad is set to True first, so the three load and configure
                        ' buttons that copy it also end up enabled.
                        .ButtonDbLoad.Enabled = True
                        .ButtonDbLoadTable.Enabled = .ButtonDbLoad.Enabled
                        .ButtonDbLoadTableFull.Enabled = .ButtonDbLoad.Enabled
                        .ButtonConfigureQuery.Enabled = .ButtonDbLoad.Enabled
                        ' Relies on UpdateRibbon having set DropDownQueryList.Enabled just before
                        ' it requests this state.
                        .GroupQueryList.Visible = (.DropDownQueryList.Enabled OrElse IsFullRibbon)
                        .LabelQueryList.Enabled = .DropDownQueryList.Enabled
                        .ButtonReloadQueryList.Enabled = .DropDownQueryList.Enabled
                        .ButtonConfigureQueryList.Enabled = True

                        .CheckBoxShowTaskPanes.Visible = True
                    Case RibbonState.ListObjectIsActive
                        .ButtonPublishToDB.Enabled = True
                        .ButtonMergeToDB.Enabled = True
                        .ButtonDbSaveTableDataAs.Enabled = True
                        If invalidate Then
                            .ButtonPublishToDB.InvalidateControl()
                            .ButtonMergeToDB.InvalidateControl()
                            .ButtonDbSaveTableDataAs.InvalidateControl()
                        End If
                        ChangeState(RibbonState.FormWizardEnabled, invalidate)
                    Case RibbonState.ListObjectIsNothing
                        .ButtonPublishToDB.Enabled = False
                        .ButtonMergeToDB.Enabled = False
                        .ButtonDbSaveTableDataAs.Enabled = False
                        If invalidate Then
                            .ButtonPublishToDB.InvalidateControl()
                            .ButtonMergeToDB.InvalidateControl()
                            .ButtonDbSaveTableDataAs.InvalidateControl()
                        End If
                        ChangeState(RibbonState.FormWizardDisabled, invalidate)
                    ' A pivot table cannot be published or merged like a list object, so it reuses
                    ' the no-list-object state.
                    Case RibbonState.PivotTableIsActive
                        ChangeState(RibbonState.ListObjectIsNothing, invalidate)

                    Case RibbonState.NotRegistered
                        ' Cleared first so that the DbFeaturesDisabled branch copies False into
                        ' ButtonDbSaveTable.
                        .ButtonDbSave.Enabled = False
                        ChangeState(RibbonState.DbFeaturesDisabled, False)
                        ChangeState(RibbonState.ListObjectIsNothing, False)
                        ChangeState(RibbonState.WorkbookDeactivated, False)

                    Case RibbonState.WorksheetIsActive
                        .ButtonConnectToDB.Enabled = True
                        .ButtonChangeConnection.Enabled = True
                        ' Merge and save-table-data-as follow ButtonPublishToDB, which
                        ' UpdateRibbon sets just before it requests this state.
                        .ButtonMergeToDB.Enabled = .ButtonPublishToDB.Enabled
                        .ButtonDbSaveTableDataAs.Enabled = .ButtonPublishToDB.Enabled
                        .ButtonConnectPivotToDB.Enabled = True
                        If .ButtonPublishToDB.Enabled Then
                            ChangeState(RibbonState.FormWizardEnabled, invalidate)
                        Else
                            ChangeState(RibbonState.FormWizardDisabled, invalidate)
                        End If
                        .CheckBoxShowTaskPanes.Enabled = True
                        .CheckBoxShowCellEditor.Enabled = True
                        .CheckBoxShowListEditor.Enabled = True

                    Case RibbonState.WorksheetIsNothing
                        .ButtonConnectToDB.Enabled = False
                        .ButtonChangeConnection.Enabled = False

                        .ButtonPublishToDB.Enabled = False
                        .ButtonMergeToDB.Enabled = False
                        .ButtonDbSaveTableDataAs.Enabled = False
                        .ButtonConnectPivotToDB.Enabled = False
                        ChangeState(RibbonState.FormWizardDisabled, invalidate)
                        .CheckBoxShowTaskPanes.Enabled = False
                        .CheckBoxShowCellEditor.Enabled = False
                        .CheckBoxShowListEditor.Enabled = False

                    Case RibbonState.WorkbookActivated
                        .ButtonDbSaveWorkbook.Enabled = True
                        .ButtonDbLoadWorkbook.Enabled = True
                        .ButtonCleanNamedCells.Enabled = True
                        .ButtonCleanPivotItems.Enabled = True
                        ' Passes False so the Wizards cascade does not invalidate form-wizard
                        ' controls one by one.
                        ChangeState(RibbonState.WizardsEnabled, False)

                    Case RibbonState.WorkbookDeactivated
                        .ButtonDbSaveWorkbook.Enabled = False
                        .ButtonDbLoadWorkbook.Enabled = False
                        .ButtonCleanNamedCells.Enabled = False
                        .ButtonCleanPivotItems.Enabled = False
                        ChangeState(RibbonState.WizardsDisabled, False)

                    Case RibbonState.FormWizardEnabled
                        .ButtonAddTableCursor.Enabled = True
                        .ButtonRemoveTableCursor.Enabled = True
                        .ButtonAddFormFields.Enabled = True
                        .ButtonRemoveFormFields.Enabled = True
                        If invalidate Then
                            .ButtonAddTableCursor.InvalidateControl()
                            .ButtonRemoveTableCursor.InvalidateControl()
                            .ButtonAddFormFields.InvalidateControl()
                            .ButtonRemoveFormFields.InvalidateControl()
                        End If

                    Case RibbonState.FormWizardDisabled
                        .ButtonAddTableCursor.Enabled = False
                        .ButtonRemoveTableCursor.Enabled = False
                        .ButtonAddFormFields.Enabled = False
                        .ButtonRemoveFormFields.Enabled = False
                        If invalidate Then
                            .ButtonAddTableCursor.InvalidateControl()
                            .ButtonRemoveTableCursor.InvalidateControl()
                            .ButtonAddFormFields.InvalidateControl()
                            .ButtonRemoveFormFields.InvalidateControl()
                        End If
                End Select
            End With
        End Sub

        Private Shared _IsFullRibbon As Boolean = False
        ''' <summary>
        ''' The setter stores the inverse in the registry as HideAdvancedMenuItems and redraws the
        ''' ribbon at once. ReloadRibbonLook writes the backing field directly, so reading the
        ''' registry does not write it back.
        ''' </summary>
        Friend Shared Property IsFullRibbon As Boolean
            Get
                Return _IsFullRibbon
            End Get
            Set(ByVal value As Boolean)
                _IsFullRibbon = value
                DbRegistry.HideAdvancedMenuItems = Not value
                ChangeRibbonLook()
            End Set
        End Property

        ''' <summary>
        ''' Shows advanced buttons, menus and groups only in full mode, then invalidates the whole
        ''' ribbon. The external tools and template menus also need content: their tool visibility
        ''' and item count come from UpdateExternalToolsVisibility and UpdateWorkbookTemplates, so
        ''' those must run before this method for the result to be correct.
        ''' </summary>
        Friend Shared Sub ChangeRibbonLook()
            With MyRibbon
                .ButtonDbSaveSQL.Visible = IsFullRibbon
                .ButtonDbSaveByMerge.Visible = IsFullRibbon
                .ButtonDbSaveByMergeSQL.Visible = IsFullRibbon
                .ButtonDbSaveTable.Visible = IsFullRibbon
                .ButtonDbSaveSheet.Visible = IsFullRibbon
                .ButtonDbSaveWorkbook.Visible = IsFullRibbon
                .ButtonDbSaveTableDataAs.Visible = IsFullRibbon
                .ButtonDbSaveQueryDataAs.Visible = IsFullRibbon

                .ButtonDbLoadTable.Visible = IsFullRibbon
                .ButtonDbLoadTableFull.Visible = IsFullRibbon
                .ButtonDbLoadSheet.Visible = IsFullRibbon
                .ButtonDbLoadWorkbook.Visible = IsFullRibbon
                .ButtonConfigureQuery.Visible = IsFullRibbon
                .ButtonConfigureParameters.Visible = IsFullRibbon

                .ButtonPublishToDB.Visible = IsFullRibbon
                .ButtonMergeToDB.Visible = IsFullRibbon
                .ButtonChangeConnection.Visible = IsFullRibbon
                .ButtonManageFramework.Visible = IsFullRibbon
                .ButtonMakeFrameworkWorkbook.Visible = IsFullRibbon
                .ButtonManageFormats.Visible = IsFullRibbon
                .MenuWindowWizard.Visible = IsFullRibbon
                .MenuFormWizard.Visible = IsFullRibbon
                .MenuPivotWizard.Visible = IsFullRibbon

                .MenuExternalTools.Visible = (IsFullRibbon _
                                              AndAlso (.MenuRealTimeToDB.Visible _
                                                       OrElse .MenuRealTimeToExcel.Visible _
                                                       OrElse .MenuConnectionManager.Visible _
                                                       OrElse .MenuSqlCmd.Visible _
                                                       OrElse .MenuWebCmd.Visible))

                .MenuWorkbookTemplates.Visible = (IsFullRibbon AndAlso .MenuWorkbookTemplates.Items.Count > 0)
                .ButtonExcelOptions.Visible = IsFullRibbon

                .CheckBoxShowCellEditor.Visible = IsFullRibbon
                .CheckBoxShowListEditor.Visible = IsFullRibbon
                .GroupHelp.Visible = IsFullRibbon

                .Invalidate()
            End With

        End Sub

        ''' <summary>
        ''' Must be called before any other member. After this, DbApp can trigger a full refresh
        ''' through the registered parameterless UpdateRibbon.
        ''' </summary>
        Friend Shared Sub Startup(ByVal ribbon As RibbonSaveToDB)
            MyRibbon = ribbon
            DbApp.SetUpdateRibbonProcedure(AddressOf DbRibbonUpdate.UpdateRibbon)
        End Sub

        ''' <summary>
        ''' Templates and external tool visibility are loaded before ReloadRibbonLook because
        ''' ChangeRibbonLook reads the template item count and the tool menus' visibility.
        ''' UpdateRibbonInfo runs the registration check, which decides whether IsRibbonOff is
        ''' cleared.
        ''' </summary>
        Friend Shared Sub UpdateRibbonStartupInfo()
            WebAuthSecurity.Salt.AppendChar("A"c)
            WebAuthSecurity.IV.AppendChar("="c)
            UpdateWorkbookTemplates()
            UpdateRibbonInfo()
            UpdateExternalToolsVisibility()
            MyRibbon.CheckBoxShowCellEditor.Pressed = TableViews.DvOptions.ShowCellEditor
            MyRibbon.CheckBoxShowListEditor.Pressed = TableViews.DvOptions.ShowListEditor
            ReloadRibbonLook()
        End Sub

        ''' <summary>
        ''' Reads the mode from the registry and syncs the "hide advanced" checkbox to the opposite
        ''' of full mode.
        ''' </summary>
        Friend Shared Sub ReloadRibbonLook()
            _IsFullRibbon = Not DbRegistry.HideAdvancedMenuItems
            MyRibbon.CheckBoxHideAdvancedMenuItems.Pressed = Not _IsFullRibbon
            ChangeRibbonLook()
        End Sub

        ''' <summary>
        ''' Looks for each tool in the add-in's own folder and in the sibling RealTimeToDB and
        ''' RealTimeToExcel folders. The command-line tools are looked for only in the add-in's
        ''' folder. Images are assigned even for tools that stay hidden.
        ''' </summary>
        Private Shared Sub UpdateExternalToolsVisibility()
            ' The assembly's CodeBase is a URI, so it is converted to a local path before the
            ' directory name is taken.
            Dim assemblyFolder = Path.GetDirectoryName(New Uri(Reflection.Assembly.GetExecutingAssembly.CodeBase).LocalPath)
            With MyRibbon
                .MenuRealTimeToDB.Image = My.Resources.RealTimeToDB
                .ButtonRealTimeToDBStart.Image = My.Resources.RealTimeToDB
                .ButtonRealTimeToDB32Start.Image = My.Resources.RealTimeToDB
                .MenuRealTimeToExcel.Image = My.Resources.RealTimeToExcel
                .MenuConnectionManager.Image = My.Resources.gConnectionManager
                .ButtonConnectionManagerStart.Image = My.Resources.gConnectionManager
                .ButtonConnectionManager32Start.Image = My.Resources.gConnectionManager
                .MenuSqlCmd.Image = My.Resources.cmd
                .ButtonSqlCmdStart.Image = My.Resources.cmd
                .ButtonSqlCmd32Start.Image = My.Resources.cmd
                .MenuWebCmd.Image = My.Resources.cmd
                .ButtonWebCmdStart.Image = My.Resources.cmd

                Dim folders() = New String() {assemblyFolder, assemblyFolder & "\..\RealTimeToDB", _
                                             assemblyFolder & "\..\RealTimeToExcel"}

                .MenuRealTimeToDB.Visible = FindFile(folders, "RealTimeToDB.exe")
                .MenuRealTimeToExcel.Visible = FindFile(folders, "RealTimeToExcel.dll")
                .ButtonProviderManagerStart.Visible = FindFile(folders, "gProviderManager.exe")
                .MenuConnectionManager.Visible = FindFile(folders, "gConnectionManager.exe")
                .MenuSqlCmd.Visible = File.Exists(Path.Combine(assemblyFolder, "gsqlcmd.exe"))
                .MenuWebCmd.Visible = File.Exists(Path.Combine(assemblyFolder, "gwebcmd.exe"))

                .ButtonRealTimeToDB32Start.Visible = FindFile(folders, "RealTimeToDB32.exe")
                .ButtonConnectionManager32Start.Visible = FindFile(folders, "gConnectionManager32.exe")
                .ButtonSqlCmd32Start.Visible = File.Exists(Path.Combine(assemblyFolder, "gsqlcmd32.exe"))

                ' This ignores the full-ribbon mode. ChangeRibbonLook later combines the same test
                ' with IsFullRibbon.
                .MenuExternalTools.Visible = (.MenuRealTimeToDB.Visible _
                                              OrElse .MenuRealTimeToExcel.Visible _
                                              OrElse .MenuConnectionManager.Visible _
                                              OrElse .MenuSqlCmd.Visible _
                                              OrElse .MenuWebCmd.Visible)
            End With

        End Sub

        ''' <summary>
        ''' Returns True on the first folder that contains the file, and False when the array is
        ''' empty or no folder has it.
        ''' </summary>
        Private Shared Function FindFile(folders() As String, fileName As String) As Boolean
            For Each folder In folders
                If File.Exists(Path.Combine(folder, fileName)) Then
                    Return True
                End If
            Next
            Return False
        End Function


        ''' <summary>
        ''' The menu is cleared before scanning, so calling this again rebuilds it rather than
        ''' adding to it. A folder that does not exist is skipped by ProcessWorkbookTemplateFolder.
        ''' </summary>
        Friend Shared Sub UpdateWorkbookTemplates()
            Dim assemblyFolder = Path.GetDirectoryName(New Uri(Reflection.Assembly.GetExecutingAssembly.CodeBase).LocalPath)
            Dim templatePath = DbRegistry.TemplatePath
            MyRibbon.MenuWorkbookTemplates.Items.Clear()
            ' An empty or missing registry path falls back to the Templates folder next to the
            ' add-in.
            If String.IsNullOrEmpty(templatePath) Then templatePath = assemblyFolder & "\Templates"

            ProcessWorkbookTemplateFolder(templatePath)

            templatePath = assemblyFolder & "\..\RealTimeToExcel\Templates"
            ProcessWorkbookTemplateFolder(templatePath)

            templatePath = assemblyFolder & "\..\RealTimeToDB\Templates"
            ProcessWorkbookTemplateFolder(templatePath)

            ' Entries from all scanned folders share one menu, which is hidden when none were
            ' found and shown in the full ribbon otherwise.
            If MyRibbon.MenuWorkbookTemplates.Items.Count = 0 Then
                MyRibbon.MenuWorkbookTemplates.Visible = False
            Else
                MyRibbon.MenuWorkbookTemplates.Visible = IsFullRibbon
            End If
        End Sub

        ''' <summary>
        ''' Sets up the per-level stacks for the recursive overload. The root sits at index 0 and is
        ''' marked as opened, so it never gets its own submenu start or end item. The arrays hold
        ''' 101 entries, which covers the root plus up to 100 nested levels.
        ''' </summary>
        Friend Shared Sub ProcessWorkbookTemplateFolder(ByVal rootPath As String)
            If Not Directory.Exists(rootPath) Then Exit Sub

            Dim folders(100) As String
            Dim opened(100) As Boolean
            Dim level As Integer = 0
            folders(0) = rootPath
            opened(0) = True

            ProcessWorkbookTemplateFolder(folders, opened, level)
        End Sub

        ''' <summary>
        ''' Walks the tree depth-first, so a folder's subfolder submenus are added before its own
        ''' files. A folder's submenu is opened only when the folder or one of its descendants holds
        ''' Excel files; when that happens, every unopened ancestor is opened first so the menu
        ''' nests correctly. For example, with root T holding only A\B\x.xlsx, the menu gets a start
        ''' item "A", a start item "B", the item "x.xlsx", and then end items for B and for A.
        ''' </summary>
        Friend Shared Sub ProcessWorkbookTemplateFolder(ByRef folders() As String, ByRef opened() As Boolean, ByVal level As Integer)
            level += 1
            ' Each sibling reuses the same slot at this level, and its opened flag is reset before
            ' recursing.
            For Each dir As String In Directory.GetDirectories(folders(level - 1))
                folders(level) = dir
                opened(level) = False
                ProcessWorkbookTemplateFolder(folders, opened, level)
            Next

            ' Steps back to this folder's own level after the subfolder loop.
            level -= 1
            Dim files() As String = Directory.GetFiles(folders(level), "*.xls*", SearchOption.TopDirectoryOnly)
            If files.Length > 0 AndAlso Not opened(level) Then
                For levelOpen = 1 To level
                    If Not opened(levelOpen) Then
                        ' The display name is the folder path with its parent's path and the
                        ' separator removed, for example "C:\T\A" under "C:\T" becomes "A".
                        Dim dirDisplay = folders(levelOpen).Substring(folders(levelOpen - 1).Length + 1)
                        Dim item = New MyRibbonItem(dirDisplay) With {.IsMenuStart = True}
                        item.ImageMso = "Folder"
                        MyRibbon.MenuWorkbookTemplates.Items.Add(item)
                        opened(levelOpen) = True
                    End If
                Next
            End If

            For Each file In files
                ' The file's label is its name relative to the folder, and the full path is kept
                ' in MyTag.
                Dim fileDisplay = file.Substring(folders(level).Length + 1)
                Dim item2 = New MyRibbonItem(fileDisplay)
                item2.MyTag = file
                item2.ImageMso = "FileSaveAsExcelXlsx"
                MyRibbon.MenuWorkbookTemplates.Items.Add(item2)
            Next

            ' Closes the submenu only if it was opened, either here or by a descendant. The root
            ' at level 0 is never closed.
            If opened(level) AndAlso level > 0 Then
                Dim item = New MyRibbonItem(folders(level)) With {.IsMenuEnd = True}
                MyRibbon.MenuWorkbookTemplates.Items.Add(item)
            End If

        End Sub

        ''' <summary>
        ''' Sets the checkbox state and redraws just that control.
        ''' </summary>
        Friend Shared Sub UpdateShowTaskPanes(ByVal pressed As Boolean)
            MyRibbon.CheckBoxShowTaskPanes.Pressed = pressed
            MyRibbon.CheckBoxShowTaskPanes.InvalidateControl()
        End Sub

        ''' <summary>
        ''' Deactivates the ribbon before re-checking the activation code, so controls start from
        ''' the disabled workbook state. IsRibbonOff is cleared only when days remain. An expired
        ''' trial (0 days) leaves the ribbon in whatever off state it already had.
        ''' </summary>
        Friend Shared Sub UpdateRibbonInfo()
            DeactivateRibbon()
            DbRegFunctions.CheckActivationCode()
            Dim ver As Integer = DbRegFunctions.RegVersion
            Dim daysLeft = DbRegFunctions.GetDaysLeft()
            If ver >= 0 Then DbApp.RunAutoRegister()
            ChangeGroupInfo(ver, daysLeft)
            If daysLeft <> 0 Then IsRibbonOff = False
        End Sub

        ''' <summary>
        ''' Starts True so nothing is enabled until UpdateRibbonInfo has checked registration.
        ''' </summary>
        Private Shared IsRibbonOff As Boolean = True
        ''' <summary>
        ''' Guards UpdateRibbonOff so that it disables the database features only once. UpdateRibbon
        ''' clears it before each evaluation.
        ''' </summary>
        Private Shared IsDbRibbonOff As Boolean = False
        ''' <summary>
        ''' Name of the list object or pivot table last seen by a full update. It lets selection
        ''' changes inside the same table skip GetRibbonData.
        ''' </summary>
        Private Shared LastListObjectName As String = Nothing
        ''' <summary>
        ''' Key of the query list currently loaded in the dropdown. UpdateRibbonQueryList rebuilds
        ''' the dropdown only when the key changes.
        ''' </summary>
        Private Shared LastQueryListKey As String = String.Empty
        ''' <summary>
        ''' Prevents UpdateRibbon from re-entering while it is running. It is reset in a Finally
        ''' block.
        ''' </summary>
        Private Shared RibbonUpdating As Boolean = False

        ''' <summary>
        ''' An empty string differs from Nothing and from every non-empty key, so the next
        ''' UpdateRibbonQueryList call rebuilds the dropdown.
        ''' </summary>
        Friend Shared Sub ClearCache()
            LastQueryListKey = String.Empty
        End Sub

        ''' <summary>
        ''' Turns off all database features except a save button for the debug sheet named
        ''' SaveToDB_SQLDebug.
        ''' </summary>
        Private Shared Sub UpdateRibbonOff(ws As Microsoft.Office.Interop.Excel.Worksheet)
            If IsDbRibbonOff Then Exit Sub

            LastQueryListKey = Nothing
            IsDbRibbonOff = True
            ' Must be set before DbFeaturesDisabled, which copies ButtonDbSave into
            ' ButtonDbSaveTable.
            MyRibbon.ButtonDbSave.Enabled = (Not ws Is Nothing AndAlso ws.Name = "SaveToDB_SQLDebug")
            ChangeState(RibbonState.DbFeaturesDisabled, False)
            MyRibbon.Invalidate()
        End Sub

        ''' <summary>
        ''' A lightweight handler for selection changes. It avoids the full UpdateRibbon whenever
        ''' the kind or name of the table under the selection has not changed.
        ''' </summary>
        Friend Shared Sub UpdateRibbonOnSelectionChange(ByVal ws As Microsoft.Office.Interop.Excel.Worksheet, ByVal target As Excel.Range)
            Dim wc = New WorksheetContext(ws)
            ' A sheet with no tables needs no change on selection, because its state was already
            ' set when the sheet was activated.
            If wc.ListObjectsCount = 0 AndAlso wc.PivotTablesCount = 0 Then Exit Sub

            ' With exactly one list object and no pivots, the table is the sheet's only table
            ' wherever the selection is, so only the publish and form-wizard controls are toggled,
            ' and only when they are currently off.
            If wc.ListObjectsCount = 1 AndAlso wc.PivotTablesCount = 0 Then
                If IsRibbonOff = False AndAlso MyRibbon.ButtonPublishToDB.Enabled = False Then
                    ChangeState(RibbonState.ListObjectIsActive, True)
                End If
                Exit Sub
            ElseIf wc.ListObjectsCount = 0 AndAlso wc.PivotTablesCount = 1 Then
                If IsRibbonOff = False AndAlso MyRibbon.ButtonPublishToDB.Enabled = True Then
                    ChangeState(RibbonState.PivotTableIsActive, True)
                End If
                Exit Sub
            End If

            Dim lo As Excel.ListObject = Nothing
            Dim pvt As Excel.PivotTable = Nothing
            Dim newListObjectName As String = Nothing, newPivotTableName As String = Nothing

            ' Used only when the sheet has list objects. For a cell outside any table,
            ' target.ListObject is Nothing.
            If wc.ListObjectsCount > 0 Then lo = target.ListObject
            If Not lo Is Nothing Then newListObjectName = lo.Name

            ' When the selection is still in the last table seen, only the list-object controls
            ' are re-enabled if needed.
            If Not lo Is Nothing AndAlso newListObjectName = LastListObjectName Then
                If MyRibbon.ButtonPublishToDB.Enabled = False Then ChangeState(RibbonState.ListObjectIsActive, True)
                Exit Sub
            End If

            If wc.PivotTablesCount > 0 Then
                pvt = wc.GetPivotTable(target)
            End If
            If Not pvt Is Nothing Then
                newPivotTableName = pvt.Name
            End If

            ' The pivot name is compared with the same field as list object names, because
            ' LastListObjectName holds whichever one was recorded last.
            If Not pvt Is Nothing AndAlso newPivotTableName = LastListObjectName Then
                If MyRibbon.ButtonPublishToDB.Enabled = True Then ChangeState(RibbonState.PivotTableIsActive, True)
                Exit Sub
            End If

            ' When the selection has left every table, nothing is done unless the database ribbon
            ' is on and a table was recorded. If the sheet has a default database list object, the
            ' database features stay on and the controls are invalidated. Otherwise the database
            ' ribbon is turned off.
            If lo Is Nothing AndAlso pvt Is Nothing Then
                If IsDbRibbonOff = False AndAlso Not String.IsNullOrEmpty(LastListObjectName) Then
                    Dim defaultObjectSet = DbApp.HasDefaultDbListObject(wc)
                    If MyRibbon.ButtonPublishToDB.Enabled Then ChangeState(RibbonState.ListObjectIsNothing, defaultObjectSet)
                    If defaultObjectSet Then
                        LastListObjectName = Nothing
                        Exit Sub
                    End If
                    LastListObjectName = Nothing

                    UpdateRibbonOff(ws)
                End If
                Exit Sub
            End If

            ' A full update is needed when the selection moved into a different table. The
            ' recorded name is then overwritten, with the pivot name taking precedence when both
            ' were found.
            UpdateRibbon(ws, wc)
            If Not pvt Is Nothing Then
                LastListObjectName = newPivotTableName
            Else
                LastListObjectName = newListObjectName
            End If
        End Sub

        ''' <summary>
        ''' The callback DbApp uses for a full refresh. Chart sheets and other non-worksheets are
        ''' passed on as Nothing, which disables the worksheet commands.
        ''' </summary>
        Friend Shared Sub UpdateRibbon()
            Dim app = MyRibbon.Application
            If Not app.ActiveWorkbook Is Nothing AndAlso Not IsRibbonOff Then
                ChangeState(RibbonState.WorkbookActivated, False)
            End If
            Dim ws As Microsoft.Office.Interop.Excel.Worksheet = Nothing
            Dim obj = app.ActiveSheet
            If Not obj Is Nothing AndAlso ExcelFunctions.GetSheetType(obj) = Microsoft.Office.Interop.Excel.XlSheetType.xlWorksheet Then
                ws = CType(obj, Microsoft.Office.Interop.Excel.Worksheet)
            End If
            UpdateRibbon(ws)
        End Sub

        ''' <summary>
        ''' Disables the workbook commands, then runs a full update with no worksheet, which either
        ''' turns the ribbon off or applies the no-worksheet state.
        ''' </summary>
        Friend Shared Sub DeactivateRibbon()
            ChangeState(RibbonState.WorkbookDeactivated, False)
            UpdateRibbon(Nothing)
        End Sub

        Friend Shared Sub UpdateRibbon(ws As Microsoft.Office.Interop.Excel.Worksheet)
            UpdateRibbon(ws, Nothing)
        End Sub

        ''' <summary>
        ''' The wc argument may be passed in by a caller that already built one; otherwise it is
        ''' created here. While the ribbon is off, only the sheet buttons are disabled, followed by
        ''' UpdateRibbonOff. Otherwise the method sets the worksheet state, asks GetRibbonData for
        ''' the sheet's capabilities, and applies them in an order that the copies inside
        ''' ChangeState depend on.
        ''' </summary>
        Friend Shared Sub UpdateRibbon(ws As Microsoft.Office.Interop.Excel.Worksheet, wc As WorksheetContext)
            If RibbonUpdating Then Exit Sub
            If IsRibbonOff Then
                With MyRibbon
                    .ButtonDbSaveSheet.Enabled = False
                    .ButtonDbLoadSheet.Enabled = False
                End With
                UpdateRibbonOff(ws)
                Exit Sub
            End If

            RibbonUpdating = True
            If ws Is Nothing Then
                ChangeState(RibbonState.WorksheetIsNothing, False)
            Else
                If wc Is Nothing Then wc = New WorksheetContext(ws)
                ' Publishing is possible when the active cell is in a list object, or when the
                ' sheet has exactly one list object wherever the cursor is.
                MyRibbon.ButtonPublishToDB.Enabled = (wc.Application.ActiveCell.ListObject IsNot Nothing OrElse wc.ListObjectsCount = 1)
                ChangeState(RibbonState.WorksheetIsActive, False)
            End If

            Dim listObjectName As String = Nothing, anyDataSource = False, isSaveTableDataAsDisabled = False, isConfigureParametersLimited = False, canSave = False, canSaveByMerge = False, canLoadSheet = False, canSaveSheet = False, showTaskPanes = False, canFilterNewRows = False, canFilterChangedRows = False, isQueryListDisabled = False, queryList As New List(Of KeyValuePair(Of String, String))
            Dim queryListIndex As Integer
            Dim parameterInfos As New List(Of DbRibbonParameterInfo)
            Dim actionInfos As New List(Of DbRibbonActionInfo)

            Try

                ' The last key is passed in only while the dropdown holds items. Once
                ' DbFeaturesDisabled has cleared it, Nothing is passed instead.
                Dim queryListKey As String = If(MyRibbon.DropDownQueryList.Items.Count = 0, Nothing, LastQueryListKey)

                ' With no worksheet, every flag keeps its False default, so anyDataSource is False
                ' and the off branch below runs.
                If Not ws Is Nothing Then
                    DbApp.GetRibbonData(wc, listObjectName, anyDataSource, isSaveTableDataAsDisabled, isConfigureParametersLimited, canSave, canSaveByMerge, canLoadSheet, canSaveSheet, showTaskPanes, canFilterNewRows, canFilterChangedRows, isQueryListDisabled, queryListKey, queryList, queryListIndex, parameterInfos, actionInfos)
                End If

                With MyRibbon
                    .IsDbRibbonActive = anyDataSource
                    .ButtonDbSaveSheet.Enabled = canSaveSheet
                    .ButtonDbLoadSheet.Enabled = canLoadSheet
                    .GroupTableData.Visible = canLoadSheet OrElse IsFullRibbon
                    .GroupSaveToDB.Visible = canLoadSheet OrElse IsFullRibbon
                    .ButtonDbSaveByMerge.Enabled = canSaveByMerge
                    .CheckBoxShowTaskPanes.Pressed = showTaskPanes
                End With

                ' Cleared so that UpdateRibbonOff can run again if this sheet has no data source.
                IsDbRibbonOff = False
                If MyRibbon.IsDbRibbonActive = False Then
                    LastListObjectName = Nothing
                    UpdateRibbonOff(ws)
                    MyRibbon.Invalidate()
                    Exit Sub
                End If
                LastListObjectName = listObjectName

                ' ButtonDbSave and DropDownQueryList.Enabled are set here because the
                ' DbFeaturesEnabled state below copies them into related controls.
                With MyRibbon
                    .ButtonDbSave.Enabled = canSave
                    ' Stays enabled unless the parameters are limited and the query has none.
                    .ButtonConfigureParameters.Enabled = (Not isConfigureParametersLimited OrElse parameterInfos.Count > 0)
                    .DropDownQueryList.Enabled = Not isQueryListDisabled
                    .ButtonDbSaveTableDataAs.Enabled = Not isSaveTableDataAsDisabled

                    .ButtonFilterNewRows.Enabled = canFilterNewRows
                    .ButtonFilterChangedRows.Enabled = canFilterChangedRows
                    ' Filtering new and changed rows together needs both abilities. With
                    ' canFilterNewRows True and canFilterChangedRows False, the button is
                    ' disabled.
                    .ButtonFilterNewAndChangedRows.Enabled = If(Not canFilterNewRows, False, canFilterChangedRows)
                    .ButtonFilterClear.Enabled = canFilterNewRows
                End With

                ChangeState(RibbonState.DbFeaturesEnabled, False)

                ' The list is rebuilt before the selected index is set, so the index refers to the
                ' new items.
                UpdateRibbonQueryList(queryList, queryListKey)
                MyRibbon.DropDownQueryList.SelectedItemIndex = queryListIndex

                UpdateRibbonParameters(parameterInfos)
                UpdateRibbonActions(actionInfos)
                MyRibbon.Invalidate()
            Finally
                RibbonUpdating = False
            End Try


        End Sub

        ''' <summary>
        ''' Compares the keys ignoring case. When the incoming key equals the last one, the existing
        ''' items and selection are kept. Only the first 1000 entries are added, so a list of 1500
        ''' shows 1000. Each item shows the pair's Value and stores its Key in MyTag.
        ''' </summary>
        Private Shared Sub UpdateRibbonQueryList(queryList As List(Of KeyValuePair(Of String, String)), queryListKey As String)
            If String.Equals(LastQueryListKey, queryListKey,
                                         StringComparison.OrdinalIgnoreCase) Then Exit Sub

            LastQueryListKey = queryListKey
            Dim maxItemsInMenu As Integer = queryList.Count
            If maxItemsInMenu > 1000 Then maxItemsInMenu = 1000
            MyRibbon.DropDownQueryList.Items.Clear()
            For item = 0 To maxItemsInMenu - 1
                Dim pair = queryList(item)
                Dim item2 As New MyRibbonItem() With {.Label = pair.Value, .MyTag = pair.Key}
                MyRibbon.DropDownQueryList.Items.Add(item2)
            Next
        End Sub

        ''' <summary>
        ''' Fills parameter slots in order and stops when every combo box slot is used. Parameters
        ''' with fixed values use the dropdown in their slot and hide the combo box; the rest use
        ''' the combo box and hide the dropdown. Slots that are not used are hidden and their text
        ''' cleared. The query parameter group shows only when the first parameter control is
        ''' visible.
        ''' </summary>
        Private Shared Sub UpdateRibbonParameters(ByVal parameters As IList(Of DbRibbonParameterInfo))
            Dim i As Integer = 0
            For Each parameterInfo As DbRibbonParameterInfo In parameters
                If i = MyRibbon.ComboBoxParameters.Length Then Exit For
                Dim control As MyRibbonControl
                If parameterInfo.IsFixedValues Then
                    control = MyRibbon.DropDownParameters(i)
                    ' A fixed-value dropdown is disabled when it offers nothing to change, for
                    ' example a single value "All" when the current text is already "All".
                    control.Enabled = (parameterInfo.Values.Count > 1 OrElse (parameterInfo.Values.Count = 1 AndAlso parameterInfo.Values(0).Key <> parameterInfo.Text))
                    MyRibbon.ComboBoxParameters(i).Visible = False
                Else
                    control = MyRibbon.ComboBoxParameters(i)
                    control.Text = parameterInfo.Text
                    MyRibbon.DropDownParameters(i).Visible = False
                End If

                With control
                    .Visible = True
                    .MyTag = parameterInfo.MyTag
                    ' Labels from the fourth slot on are indented by two spaces.
                    .Label = If(i < 3, "", "  ") & parameterInfo.Label & ": "
                    .ScreenTip = parameterInfo.Label
                    .SuperTip = parameterInfo.SuperTip

                    .Items.Clear()
                    Dim currentItem As Integer = -1
                    Dim maxItemsInMenu As Integer = parameterInfo.Values.Count
                    ' Caps the list at 999 items, so a list of 1000 or more shows 999.
                    If maxItemsInMenu >= 1000 Then maxItemsInMenu = 999
                    For item = 0 To maxItemsInMenu - 1
                        Dim item2 As New MyRibbonItem(parameterInfo.Values(item).Key) _
                            With {
                                .MyTag = parameterInfo.Values(item).Value
                            }
                        .Items.Add(item2)

                        ' Matching is an exact, case-sensitive label comparison. If more than one
                        ' item matches, the last match wins.
                        If String.Equals(item2.Label, parameterInfo.Text) Then currentItem = item
                    Next
                    If currentItem >= 0 Then
                        .SelectedItemIndex = currentItem
                    Else
                        ' When the current text is not among the values, it is added and selected.
                        ' An item with a blank label stays first: for example, items "", "A", "B"
                        ' with text "C" become "", "C", "A", "B" with index 1 selected.
                        Dim item2 As New MyRibbonItem(parameterInfo.Text)
                        If .Items.Count = 0 Then
                            .Items.Add(item2)
                            .SelectedItemIndex = 0
                        ElseIf (.Items(0).Label = String.Empty AndAlso .Items.Count = 1) Then
                            .Items.Add(item2)
                            .SelectedItemIndex = 1
                        ElseIf .Items(0).Label = String.Empty Then
                            .Items.Insert(1, item2)
                            .SelectedItemIndex = 1
                        Else
                            .Items.Insert(0, item2)
                            .SelectedItemIndex = 0
                        End If
                    End If
                End With
                i += 1
            Next
            For j = i To MyRibbon.ComboBoxParameters.Length - 1
                With MyRibbon.ComboBoxParameters(j)
                    .Visible = False
                    .Text = Nothing
                End With
                With MyRibbon.DropDownParameters(j)
                    .Visible = False
                    .Text = Nothing
                End With
            Next

            With MyRibbon
                .GroupQueryParameters.Visible = (.ComboBoxParameter1.Visible OrElse .DropDownParameter1.Visible)
            End With

        End Sub

        ''' <summary>
        ''' Rebuilds the actions menu from scratch on every call and hides it when there are no
        ''' actions. Separator entries keep only their label; other entries carry an image, tips and
        ''' MyTag.
        ''' </summary>
        Private Shared Sub UpdateRibbonActions(ByVal actions As IList(Of DbRibbonActionInfo))
            Dim item As MyRibbonItem
            MyRibbon.MenuActions.Items.Clear()
            If actions.Count = 0 Then
                MyRibbon.MenuActions.Visible = False
                Exit Sub
            Else
                MyRibbon.MenuActions.Visible = True
            End If
            For Each action In actions
                item = New MyRibbonItem(action.Label)
                If action.IsSeparator Then
                    item.IsMenuSeparator = True
                Else
                    item.ImageMso = action.ImageMso
                    item.ScreenTip = action.ScreenTip
                    ' CRLF is replaced first so each pair becomes one &#13; reference rather than
                    ' two; lone CR and LF are then replaced as well. An empty tip becomes Nothing.
                    item.SuperTip = If(String.IsNullOrEmpty(action.SuperTip), Nothing, action.SuperTip.Replace(vbCrLf, "&#13;").Replace(vbCr, "&#13;").Replace(vbLf, "&#13;"))
                    item.MyTag = action.MyTag
                End If
                MyRibbon.MenuActions.Items.Add(item)
            Next
        End Sub

        ''' <summary>
        ''' Switches Excel to the SaveToDB tab, but only when the application version string is
        ''' greater than "12.0" and the ribbon UI object exists.
        ''' </summary>
        Friend Shared Sub ActivateTab()
            If MyRibbon.Application.Version > "12.0" AndAlso
                Not (MyRibbon.RibbonUI Is Nothing) Then
                MyRibbon.RibbonUI.ActivateTabQ("TabSaveToDB", "SaveToDB")
            End If
        End Sub

    End Class
End Namespace
