' Connects the TableViews ribbon controls to shared handlers that pass each click on to DvApp,
' DvOptions, LocalizationManager or AppHelp. Startup must run first. It stores the ribbon in the
' shared MyRibbon field, which every handler reads, and then registers the handlers. Handlers that
' change the workbook turn screen updating off around the work and restore it in Finally, then
' refresh the ribbon through DvRibbonUpdate.UpdateRibbon. Controls that share a handler are told
' apart by comparing the sender's ID with NameOf of the ribbon member, so a control's ID must
' equal its member name for its case to match.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports Microsoft.Office.Interop
Imports Galtario.Core
Imports Galtario.ExcelRibbon

Namespace TableViews.DvExcelEvents

    ''' <summary>
    ''' Holds only shared members; the private constructor below stops instances from being created.
    ''' </summary>
    Friend NotInheritable Class DvRibbonEvents

        ''' <summary> Used by all event handling procedures. </summary>
        Private Shared MyRibbon As RibbonTableViews

        ''' <summary>
        ''' Private so the class can only be used through its shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Initializes the RibbonEvents module, e.g. the ToolStripItem event handlers.
        ''' </summary>
        Friend Shared Sub Startup(ByVal ribbon As RibbonTableViews)
            ' Set before any AddHandler so every handler finds the ribbon. Calling Startup twice
            ' with the same ribbon would register each handler again, and each click would then
            ' run it twice.
            MyRibbon = ribbon

            With MyRibbon
                ' Registers ToolStripItem event handlers
                AddHandler .DropDownTableView.SelectionChanged, AddressOf DropDownTableView_SelectionChanged

                ' Each of these buttons has its own handler, so no ID check happens for them.
                AddHandler .ButtonShowAll.Click, AddressOf ButtonShowAll_Click
                AddHandler .ButtonSave.Click, AddressOf ButtonSave_Click
                AddHandler .ButtonCopyAndInsertRows.Click, AddressOf ButtonCopyAndInsertRows_Click

                ' Both buttons open the same Organize dialog through one handler.
                AddHandler .ButtonOrganizeTableViews.Click, AddressOf ButtonOrganizeTableViews_Click
                AddHandler .ButtonTableViewsDialog.Click, AddressOf ButtonOrganizeTableViews_Click

                ' The four add-window buttons share one handler, which takes the window side from
                ' the sender's ID.
                AddHandler .ButtonAddWindowRight.Click, AddressOf ButtonAddWindow_Click
                AddHandler .ButtonAddWindowLeft.Click, AddressOf ButtonAddWindow_Click
                AddHandler .ButtonAddWindowTop.Click, AddressOf ButtonAddWindow_Click
                AddHandler .ButtonAddWindowBottom.Click, AddressOf ButtonAddWindow_Click
                AddHandler .ButtonArrangeWindows.Click, AddressOf ButtonArrangeWindows_Click

                ' All option check boxes share one handler, which picks the option from the control ID.
                AddHandler .CheckBoxShowTableViewsAtDataTab.Click, AddressOf CheckBoxOption_Click
                AddHandler .CheckBoxShowTableViewsAtViewTab.Click, AddressOf CheckBoxOption_Click
                AddHandler .CheckBoxShowTableViewsAtDesignTab.Click, AddressOf CheckBoxOption_Click
                AddHandler .CheckBoxShowTableViewsUrlMenu.Click, AddressOf CheckBoxOption_Click
                AddHandler .CheckBoxShowTableViewsContextMenu.Click, AddressOf CheckBoxOption_Click
                AddHandler .CheckBoxAutoActivateTableRelatedWindows.Click, AddressOf CheckBoxOption_Click
                AddHandler .CheckBoxAutoArrangeWindows.Click, AddressOf CheckBoxOption_Click
                AddHandler .CheckBoxAutoHideTaskbarMdiWindows.Click, AddressOf CheckBoxOption_Click
                AddHandler .CheckBoxDoubleClickCalendar.Click, AddressOf CheckBoxOption_Click
                AddHandler .CheckBoxAutoFilterRow.Click, AddressOf CheckBoxOption_Click
                AddHandler .CheckBoxAutoOpenLastFile.Click, AddressOf CheckBoxOption_Click

                ' The form and page buttons share two handlers, which pick the form or page from the control ID.
                AddHandler .ButtonTableViewsRateProduct.Click, AddressOf ButtonRunForm_Click
                AddHandler .ButtonTableViewsRecommend.Click, AddressOf ButtonRunForm_Click
                AddHandler .ButtonTableViewsAbout.Click, AddressOf ButtonRunForm_Click
                AddHandler .ButtonTableViewsOnlineHelp.Click, AddressOf ButtonRunPage_Click
                AddHandler .ButtonTableViewsSupport.Click, AddressOf ButtonRunPage_Click
                AddHandler .ButtonTableViewsVisitWebsite.Click, AddressOf ButtonRunPage_Click
                AddHandler .ButtonTableViewsRateAtPinpoint.Click, AddressOf ButtonRunPage_Click
                AddHandler .ButtonTableViewsCheckUpdates.Click, AddressOf ButtonRunPage_Click
            End With

        End Sub

        ''' <summary>
        ''' Calls to this method are removed by the compiler in builds without the DEBUG constant,
        ''' so release builds keep the normal handler.
        ''' </summary>
        <Diagnostics.Conditional("DEBUG")> _
        Friend Shared Sub SetupDebugHandler(ByVal handler As EventHandler(Of MyRibbonControlEventArgs))
            ' Must run after Startup, because MyRibbon is read here. Only ButtonOrganizeTableViews
            ' is redirected; ButtonTableViewsDialog keeps the original handler.
            RemoveHandler MyRibbon.ButtonOrganizeTableViews.Click, AddressOf ButtonOrganizeTableViews_Click
            AddHandler MyRibbon.ButtonOrganizeTableViews.Click, handler
        End Sub

#Region "DROPDOWN EVENT HANDLERS AND PROCEDURES"

        ''' <summary>
        ''' Event handler for the DropDownTableView item selection change.
        ''' </summary>
        Private Shared Sub DropDownTableView_SelectionChanged(ByVal sender As Object, _
                                                              ByVal e As MyRibbonControlEventArgs)

            Dim app As Excel.Application = MyRibbon.Application
            ' The active sheet is captured before the view loads and is passed to UpdateRibbon
            ' afterwards.
            Dim wks As Excel.Worksheet = app.ActiveSheet
            ' The selected item's label is the view name handed to DvApp.LoadView.
            Dim viewName As String = e.Control.SelectedItem.Label

            Try
                ' Screen updating stays off while the view loads; the Finally block turns it back
                ' on whether loading succeeds or throws.
                app.ScreenUpdatingLogged("DvRibbonEvents.DropDownTableView_SelectionChanged", False)
                DvApp.LoadView(MyRibbon.LastListObject, viewName)
            Catch ex As COMException
                ' On a COM failure the stored list object is cleared, so later handlers see
                ' Nothing instead of the failing object. Other exception types propagate after
                ' Finally runs.
                MyRibbon.LastListObject = Nothing
            Finally
                app.ScreenUpdatingLogged("DvRibbonEvents.DropDownTableView_SelectionChanged", True)
            End Try

            ' Runs only when no exception escapes the Try, so the ribbon shows the state after the
            ' load.
            DvRibbonUpdate.UpdateRibbon(wks)
        End Sub

#End Region

#Region "BUTTONS WITH CUSTOM EVENT HANDLERS"

        ''' <summary> Event handler for ButtonSave button. </summary>
        Private Shared Sub ButtonSave_Click(ByVal sender As Object, _
                                            ByVal e As MyRibbonControlEventArgs)

            ' With an empty dropdown there is no view to overwrite, so the click is handled as
            ' Save As.
            If MyRibbon.DropDownTableView.Items.Count = 0 Then
                ButtonSaveAs_Click(sender, e)
                Exit Sub
            End If

            Dim viewName As String = MyRibbon.DropDownTableView.SelectedItem.Label
            ' An empty or null label also counts as no named view and goes to Save As.
            If String.IsNullOrEmpty(viewName) Then
                ButtonSaveAs_Click(sender, e)
                Exit Sub
            End If

            With MyRibbon.Application
                Try
                    .ScreenUpdatingLogged("DvRibbonEvents.ButtonSave_Click", False)
                    ' Overwrites the view under the selected name. Unlike Save As, no ribbon
                    ' refresh follows here.
                    DvApp.SaveView(MyRibbon.LastListObject, viewName)
                Finally
                    .ScreenUpdatingLogged("DvRibbonEvents.ButtonSave_Click", True)
                End Try
            End With

        End Sub

        ''' <summary> Event handler for ButtonSaveAs button. </summary>
        Private Shared Sub ButtonSaveAs_Click(ByVal sender As Object, _
                                              ByVal e As MyRibbonControlEventArgs)

            Dim app As Excel.Application = MyRibbon.Application
            Dim wks As Excel.Worksheet = app.ActiveSheet

            Dim viewName As String = Nothing
            ' viewName stays Nothing when nothing is selected; otherwise it starts as the selected
            ' label.
            If MyRibbon.DropDownTableView.SelectedItem IsNot Nothing Then viewName = MyRibbon.DropDownTableView.SelectedItem.Label

            ' Saving happens only when RunSaveAsForm returns True. The same viewName variable is
            ' then used as the name to save under.
            If DvApp.RunSaveAsForm(MyRibbon.LastListObject, viewName) Then
                Try
                    app.ScreenUpdatingLogged("DvRibbonEvents.ButtonSaveAs_Click", False)
                    DvApp.SaveView(MyRibbon.LastListObject, viewName)
                Finally
                    app.ScreenUpdatingLogged("DvRibbonEvents.ButtonSaveAs_Click", True)
                End Try

                ' The ribbon is refreshed only after a save, so cancelling the form leaves it
                ' unchanged.
                DvRibbonUpdate.UpdateRibbon(wks)
            End If

        End Sub

        ''' <summary>
        ''' Custom ShowAll command for non-listobjects at sheet and Autofilter ListObjects.
        ''' </summary>
        Private Shared Sub ButtonShowAll_Click(ByVal sender As Object, _
                                               ByVal e As MyRibbonControlEventArgs)
            Dim app As Excel.Application = MyRibbon.Application
            Dim wks As Excel.Worksheet = app.ActiveSheet
            ' LastListObject must be set here, because its Range is read at once.
            Dim rngLastList As Excel.Range = MyRibbon.LastListObject.Range
            Dim isOk As Boolean

            app.ScreenUpdatingLogged("DvRibbonEvents.ButtonShowAll_Click", False)

            ' Make visible Columns without header
            For Each r As Excel.Range In rngLastList.Columns
                If r.Hidden Then
                    ' Every hidden column to the right of the list's first column is shown. The
                    ' first column is shown only when the list's top-left cell does not start with
                    ' "_". For a list in B:E, hidden column D (4 > 2) is shown, while hidden
                    ' column B is shown only if B's header text lacks the leading underscore.
                    If r.Column > rngLastList.Column Then
                        ' Column of a different listObject, show
                        r.Hidden = False
                    ElseIf Not Left(CStr(rngLastList.Cells(1, 1).Value), 1) = "_" Then
                        ' Column of parent listObject, show if not starts with _
                        r.Hidden = False
                    End If
                End If
            Next

            ' Activate "Show All" command
            Try
                ' A COMException from the sheet-level ShowAllData is swallowed and leaves isOk
                ' False.
                wks.ShowAllData()
                isOk = True
            Catch ex As COMException
            End Try

            ' Falls back to the list's own AutoFilter only when the sheet-level call failed and
            ' the range belongs to a ListObject. And evaluates both sides.
            If Not isOk And rngLastList.ListObject IsNot Nothing Then
                Try
                    ' Try again now Autofilters visible
                    Dim afList As Excel.AutoFilter = rngLastList.ListObject.AutoFilter
                    If afList IsNot Nothing Then afList.ShowAllData()
                Catch ex As COMException
                End Try
            End If

            With MyRibbon
                If .DropDownTableView.Items.Count > 0 AndAlso _
                            Not String.IsNullOrEmpty(.DropDownTableView.Items(0).Label) Then
                    ' When the first entry has a label, a new MyRibbonItem replaces it. Inserting
                    ' at 0 moves the old first entry to index 1, which is then removed, so the
                    ' item count stays the same. Invalidate makes the ribbon read the items again.
                    .DropDownTableView.Items.Insert(0, New MyRibbonItem)
                    .DropDownTableView.Items.RemoveAt(1)
                    .Invalidate()
                End If
            End With

            ' Records an empty last-view name for the list, since no saved view now applies.
            DvApp.SetLastView(MyRibbon.LastListObject, "")
            ' Screen updating is turned back on before the ribbon refresh, in the same order as
            ' the other handlers.
            app.ScreenUpdatingLogged("DvRibbonEvents.ButtonShowAll_Click", True)
            DvRibbonUpdate.UpdateRibbon(wks)
        End Sub

        ''' <summary>
        ''' Event handler for ButtonCopyAndInsertRows ribbon button.
        ''' </summary>
        Private Shared Sub ButtonCopyAndInsertRows_Click(ByVal sender As Object, _
                                                         ByVal e As MyRibbonControlEventArgs)

            ' Passes the current Excel selection, whatever kind of object it is, to
            ' DvApp.CopyAndInsertRows; no ribbon refresh follows.
            DvApp.CopyAndInsertRows(MyRibbon.Application.Selection)

        End Sub

#End Region

#Region "BUTTONS WINDOW ORGANIZER"

        Friend Shared Sub ButtonAddWindow_Click(ByVal sender As Object, _
                                                ByVal e As MyRibbonControlEventArgs)

            Dim app As Excel.Application = MyRibbon.Application

            ' DirectCast throws if the sender is not a MyRibbonControl. An unmatched ID exits
            ' before the refresh, so no window is added.
            Select Case DirectCast(sender, MyRibbonControl).ID
                Case NameOf(MyRibbon.ButtonAddWindowRight)
                    DvApp.AddWindow(app, WindowSide.Right)
                Case NameOf(MyRibbon.ButtonAddWindowLeft)
                    DvApp.AddWindow(app, WindowSide.Left)
                Case NameOf(MyRibbon.ButtonAddWindowTop)
                    DvApp.AddWindow(app, WindowSide.Top)
                Case NameOf(MyRibbon.ButtonAddWindowBottom)
                    DvApp.AddWindow(app, WindowSide.Bottom)
                Case Else
                    Exit Sub
            End Select

            ' Uses the UpdateRibbon overload without a sheet, unlike the view handlers, which pass
            ' the active sheet.
            DvRibbonUpdate.UpdateRibbon()
        End Sub

        Friend Shared Sub ButtonArrangeWindows_Click(ByVal sender As Object, _
                                                     ByVal e As MyRibbonControlEventArgs)

            ' Arranges the application's windows and then refreshes the ribbon, just as the
            ' add-window handler does.
            DvApp.ArrangeWindows(MyRibbon.Application)
            DvRibbonUpdate.UpdateRibbon()
        End Sub
#End Region

#Region "RIBBON MENU CHECKBOXES EVENTS PROCEDURES"

        Friend Shared Sub CheckBoxOption_Click(ByVal sender As Object, _
                                               ByVal e As MyRibbonControlEventArgs)

            Dim chk As MyRibbonControl = DirectCast(sender, MyRibbonControl)
            ' Pressed is the check box's new state, and ChangeOption stores it under the option
            ' matching the control ID.
            ChangeOption(chk.ID, chk.Pressed)
            ' ChangeOption already refreshes for known IDs, so a known option refreshes twice and
            ' an unknown one once.
            DvRibbonUpdate.UpdateRibbon()
        End Sub

        ''' <summary>
        ''' To be used for not Notified options.
        ''' </summary>
        Friend Shared Sub ChangeOption(ByVal controlId As String,
                                       ByVal value As Boolean)

            ' Each case writes the value to DvOptions. The three tab cases also show or hide their
            ' ribbon group at once, so the group matches the option without waiting for a refresh.
            Select Case controlId
                Case NameOf(MyRibbon.CheckBoxShowTableViewsAtDataTab)
                    DvOptions.ShowGroupAtDataTab = value
                    MyRibbon.GroupData.Visible = value
                Case NameOf(MyRibbon.CheckBoxShowTableViewsAtViewTab)
                    DvOptions.ShowGroupAtViewTab = value
                    MyRibbon.GroupView.Visible = value
                Case NameOf(MyRibbon.CheckBoxShowTableViewsAtDesignTab)
                    DvOptions.ShowGroupAtDesignTab = value
                    MyRibbon.GroupDesign.Visible = value
                Case NameOf(MyRibbon.CheckBoxShowTableViewsUrlMenu)
                    DvOptions.ShowUrlMenu = value
                Case NameOf(MyRibbon.CheckBoxShowTableViewsContextMenu)
                    DvOptions.ShowContextMenu = value

                Case NameOf(MyRibbon.CheckBoxAutoActivateTableRelatedWindows)
                    DvOptions.AutoActivateTableRelatedWindows = value
                Case NameOf(MyRibbon.CheckBoxAutoArrangeWindows)
                    DvOptions.AutoArrangeWindows = value
                Case NameOf(MyRibbon.CheckBoxAutoHideTaskbarMdiWindows)
                    DvOptions.AutoHideTaskbarMdiWindows = value
                    ' After the option is stored, the taskbar state of the child windows is
                    ' applied again right away.
                    DvWindowTaskBar.ShowHideChildWindows(MyRibbon.Application)

                Case NameOf(MyRibbon.CheckBoxDoubleClickCalendar)
                    DvOptions.ShowDoubleClickCalendar = value

                Case NameOf(MyRibbon.CheckBoxAutoFilterRow)
                    DvOptions.AutoFilterRow = value

                Case NameOf(MyRibbon.CheckBoxAutoOpenLastFile)
                    DvOptions.AutoOpenLastFile = value

                Case Else ' Unknown control ID
                    ' An unknown ID returns without changing any option or refreshing the ribbon.
                    Exit Sub
            End Select

            DvRibbonUpdate.UpdateRibbon()
        End Sub

#End Region

#Region "RIBBON MENU CUSTOM EVENT HANDLERS"

        ''' <summary> Event handler for ButtonTableViewsDialog button. </summary>
        Friend Shared Sub ButtonOrganizeTableViews_Click(ByVal sender As Object, _
                                                         ByVal e As MyRibbonControlEventArgs)

            ' Opens the Organize dialog for the current list object; the ribbon refresh runs after
            ' the call returns.
            DvApp.RunFormTableViews(MyRibbon.Application, MyRibbon.LastListObject)
            DvRibbonUpdate.UpdateRibbon()
        End Sub

        ''' <summary>Event handler for menu Languages (at Data tab).</summary>
        Private Shared Sub MenuLanguages_Click(
                                            ByVal sender As Object,
                                            ByVal e As MyRibbonControlEventArgs)

            ' The selected index picks a culture from the list returned for the "TableViews-"
            ' group, so the menu items must follow that list's order.
            Dim i As Integer = DirectCast(sender, MyRibbonControl).SelectedItemIndex
            Dim groupName As String = "TableViews-"

            ' Return if current language selected
            If LocalizationManager.CultureInfo.Name = LocalizationManager.AvailableInterfaceCultures(groupName)(i).Name Then Exit Sub

            ' Loads the strings for the chosen culture; the ribbon then takes the culture that is
            ' now current.
            LocalizationManager.Load(groupName, LocalizationManager.AvailableInterfaceCultures(groupName)(i))
            MyRibbon.AddInCultureInfo = LocalizationManager.CultureInfo

            Dim addInFileName As New Uri(System.Reflection.Assembly.GetExecutingAssembly.CodeBase)
            AppHelp.Load(IO.Path.GetDirectoryName(addInFileName.LocalPath) & "\Help", _
                         IO.Path.GetFileNameWithoutExtension(addInFileName.LocalPath), _
                         MyRibbon.AddInCultureInfo)

            ' Records the culture name, such as en-US, in DvRegistry.DisplayLanguage.
            DvRegistry.DisplayLanguage = LocalizationManager.CultureInfo.Name

        End Sub

        ''' <summary> Event handler for ButtonHelp button. </summary>
        Private Shared Sub ButtonHelp_Click(ByVal sender As Object, _
                                            ByVal e As MyRibbonControlEventArgs)

            ' Opens help at a topic ID with no parent control.
            AppHelp.ShowHelp(Nothing, HelpNavigator.TopicId, "1101")

        End Sub

        ''' <summary> Event handler for About.Tab ribbon buttons. </summary>
        Private Shared Sub ButtonRunForm_Click(ByVal sender As Object, _
                                               ByVal e As MyRibbonControlEventArgs)

            Dim ctl As MyRibbonControl = DirectCast(sender, MyRibbonControl)

            ' Each known ID opens its own form; nothing is refreshed afterwards.
            Select Case ctl.ID

                Case NameOf(MyRibbon.ButtonTableViewsRateProduct)
                    DvApp.RunFormRate()

                Case NameOf(MyRibbon.ButtonTableViewsRecommend)
                    DvApp.RunFormRecommend()

                Case NameOf(MyRibbon.ButtonTableViewsAbout)
                    DvApp.RunFormAbout()

                Case Else ' Unknown control ID
                    ' For an unmatched ID, the ID is formatted into the localized message's {0}
                    ' placeholder and shown as a warning; no form opens.
                    MsgBox(LocalizationManager.GetString("Unknown Control ID: {0}", ctl.ID), MsgBoxStyle.Exclamation, "TableViews ButtonRunForm_Click")

            End Select

        End Sub

        ''' <summary> Event handler for About tab Support ribbon buttons. </summary>
        Private Shared Sub ButtonRunPage_Click(ByVal sender As Object, _
                                               ByVal e As MyRibbonControlEventArgs)

            Dim ctl As MyRibbonControl = DirectCast(sender, MyRibbonControl)
            Dim uri As String

            ' Each known ID maps to a page key, which is passed to DvApp.RunWebpage.
            Select Case ctl.ID

                Case NameOf(MyRibbon.ButtonTableViewsOnlineHelp)
                    uri = "tableviews_help"

                Case NameOf(MyRibbon.ButtonTableViewsSupport)
                    uri = "tableviews_support"

                Case NameOf(MyRibbon.ButtonTableViewsVisitWebsite)
                    uri = "tableviews"

                Case NameOf(MyRibbon.ButtonTableViewsRateAtPinpoint)
                    uri = "tableviews_pinpoint"

                Case NameOf(MyRibbon.ButtonTableViewsCheckUpdates)
                    uri = "tableviews_updates"

                Case Else ' Unknown control ID
                    MsgBox(LocalizationManager.GetString("Unknown Control ID: {0}", ctl.ID), MsgBoxStyle.Exclamation, "TableViews ButtonRunPage_Click")
                    ' The exit is needed because uri is unassigned for an unknown ID and must not
                    ' reach RunWebpage.
                    Exit Sub
            End Select

            DvApp.RunWebpage(uri)
        End Sub

#End Region

    End Class

End Namespace
