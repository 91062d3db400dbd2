' Lets the user manage the saved table views of a workbook's lists: pick a list in the combo box,
' then reorder, rename or delete its views in the list box. ViewsList and ListNamesList are the
' working copies shared by all handlers; each edit changes them first, passes them to DvApp, and
' then rebinds the controls. Choosing a list reloads ViewsList, and every selection change ends in
' UpdateButtons, which decides which actions are allowed. Workbook must be set before the form
' loads.
Imports Galtario.Core
Imports Excel = Microsoft.Office.Interop.Excel
Imports Galtario.ExcelCore

Namespace TableViews.Forms
Friend Class FormTableViews

    Friend Property Workbook As Excel.Workbook
    ''' <summary>
    ''' Optional; when set, Form_Load preselects its list name instead of the active sheet's.
    ''' </summary>
    Friend Property ListObject As DvListObject

    Private Property ListNamesList As IList(Of String) = Nothing
    Private Property ViewsList As IList(Of String) = Nothing

    Private Sub Form_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        LocalizationManager.Load(Me)

        ' Binding the data source and then setting SelectedItem can raise SelectedIndexChanged,
        ' which is what loads ViewsList for the first shown list.
        Me.ListNamesList = DvApp.GetListNames(Me.Workbook)
        Me.ComboBoxListName.DataSource = Me.ListNamesList
        If Me.ListObject IsNot Nothing Then
            Me.ComboBoxListName.SelectedItem = DvApp.GetListName(Me.ListObject)
        Else
            ' Without a list object, the entry is built from the "sheet:" prefix and the active
            ' sheet's name.
            Me.ComboBoxListName.SelectedItem = "sheet:" & ExcelFunctions.GetSheetName(Me.Workbook.ActiveSheet)
        End If

        Me.UpdateButtons()
    End Sub

    Private Sub ButtonOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonOK.Click
    End Sub

    ''' <summary>
    ''' The handler is detached while rebinding, so that clearing the data source and resetting to
    ''' -1 do not load views for a null or stale name. Callers then set SelectedIndex with the
    ''' handler attached again, which loads the views of the new choice.
    ''' </summary>
    Private Sub UpdateComboBoxListName()
        RemoveHandler Me.ComboBoxListName.SelectedIndexChanged, AddressOf ComboBoxListName_SelectedIndexChanged
        Me.ComboBoxListName.DataSource = Nothing
        Me.ComboBoxListName.DataSource = Me.ListNamesList
        Me.ComboBoxListName.SelectedIndex = -1
        AddHandler Me.ComboBoxListName.SelectedIndexChanged, AddressOf ComboBoxListName_SelectedIndexChanged
    End Sub

    ''' <summary>
    ''' The handler is detached for the rebind; callers set SelectedIndex afterwards, which raises
    ''' it once and refreshes the buttons.
    ''' </summary>
    Private Sub UpdateListBoxViews()
        RemoveHandler Me.ListBoxViews.SelectedIndexChanged, AddressOf ListBoxViews_SelectedIndexChanged
        ' The list was edited in place. The list box is bound to a copy of it, as Mono's list box
        ' bound again to the same list keeps its old position, past the end of a shorter list.
        Me.ListBoxViews.DataSource = Nothing
        Me.ListBoxViews.DataSource = New List(Of String)(Me.ViewsList)
        AddHandler Me.ListBoxViews.SelectedIndexChanged, AddressOf ListBoxViews_SelectedIndexChanged
    End Sub

    Private Sub ComboBoxListName_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBoxListName.SelectedIndexChanged
        Dim listName As String = CStr(Me.ComboBoxListName.SelectedItem)

        Me.ViewsList = DvApp.GetViews(Me.Workbook, listName)
        ' Binds the list itself; later edits go through UpdateListBoxViews, which binds a copy.
        Me.ListBoxViews.DataSource = Me.ViewsList

        Me.UpdateButtons()
    End Sub

    Private Sub ListBoxViews_Leave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListBoxViews.Leave
        Me.UpdateButtons()
    End Sub

    Private Sub ListBoxViews_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListBoxViews.SelectedIndexChanged
        Me.UpdateButtons()
    End Sub

    ''' <summary>
    ''' Only enabled when the index is above 0. Example: views A,B,C,D with C at index 2: removing C
    ''' gives A,B,D, inserting at 1 gives A,C,B,D, and index 1 is selected.
    ''' </summary>
    Private Sub ButtonUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonUp.Click
        Dim listName As String = CStr(Me.ComboBoxListName.SelectedItem)
        Dim viewName As String = CStr(Me.ListBoxViews.SelectedItem)
        Dim selectedIndex As Integer = ListBoxViews.SelectedIndex

        Me.ViewsList.Remove(viewName)
        Me.ViewsList.Insert(selectedIndex - 1, viewName)
        DvApp.SetViews(Me.Workbook, listName, ViewsList)

        Me.UpdateListBoxViews()
        Me.ListBoxViews.SelectedIndex = selectedIndex - 1
    End Sub

    ''' <summary>
    ''' Only enabled below the last index. Example: A,B,C,D with B at index 1: removal gives A,C,D,
    ''' inserting at 2 gives A,C,B,D.
    ''' </summary>
    Private Sub ButtonDown_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonDown.Click
        Dim listName As String = CStr(Me.ComboBoxListName.SelectedItem)
        Dim viewName As String = CStr(Me.ListBoxViews.SelectedItem)
        Dim selectedIndex As Integer = Me.ListBoxViews.SelectedIndex

        Me.ViewsList.Remove(viewName)
        Me.ViewsList.Insert(selectedIndex + 1, viewName)
        DvApp.SetViews(Me.Workbook, listName, Me.ViewsList)

        Me.UpdateListBoxViews()
        Me.ListBoxViews.SelectedIndex = selectedIndex + 1
    End Sub

    Private Sub ButtonRename_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonRename.Click
        Dim listName As String = CStr(Me.ComboBoxListName.SelectedItem)
        Dim viewName As String = CStr(Me.ListBoxViews.SelectedItem)
        Dim newName As String
        Dim form As New FormSaveViewAs
        Try
            form.ViewNames = Me.ViewsList
            form.ViewName = viewName
            form.RenameMode = True
            ' Exit Sub inside Try still runs the Finally block, so the dialog is disposed on
            ' cancel too.
            If form.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then
                Exit Sub
            End If
            newName = form.ViewName
        Finally
            form.Dispose()
        End Try

        If newName <> viewName Then
            ' Renaming onto an existing name first deletes that view, after the user confirms.
            If Me.ViewsList.IndexOf(newName) >= 0 Then
                If (MsgBox(LocalizationManager.GetString("The table view {0} exists.\r\nAre you sure you want to replace it with the table view {1}?", _
                    newName, viewName), MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Exclamation)) _
                    <> MsgBoxResult.Yes Then
                    Exit Sub
                End If
                Me.ViewsList.Remove(newName)
                DvApp.DeleteView(Me.Workbook, listName, newName)
            End If

            DvApp.RenameView(Me.Workbook, listName, viewName, newName)
            ' The index is looked up again because removing newName may shift it. Example: X,Y,Z
            ' renaming Z to X: after removing X the list is Y,Z, Z is at 1, giving Y,X.
            Dim selectedIndex As Integer = Me.ViewsList.IndexOf(viewName)
            Me.ViewsList(selectedIndex) = newName
            DvApp.SetViews(Me.Workbook, listName, Me.ViewsList)

            Me.UpdateListBoxViews()
            Me.ListBoxViews.SelectedItem = newName
        End If
    End Sub

    Private Sub ButtonDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonDelete.Click
        Dim listName As String = CStr(Me.ComboBoxListName.SelectedItem)
        Dim viewName As String = CStr(Me.ListBoxViews.SelectedItem)
        Dim selectedIndex As Integer = Me.ListBoxViews.SelectedIndex

        Me.ViewsList.Remove(viewName)
        DvApp.DeleteView(Me.Workbook, listName, viewName)
        DvApp.SetViews(Me.Workbook, listName, Me.ViewsList)

        Me.UpdateListBoxViews()
        ' Keeps the same position, or the new last one. Example: A,B,C deleting C at 2 leaves 2
        ' items, so index 1 is selected.
        If selectedIndex < Me.ViewsList.Count Then
            Me.ListBoxViews.SelectedIndex = selectedIndex
        ElseIf Me.ViewsList.Count > 0 Then
            Me.ListBoxViews.SelectedIndex = Me.ViewsList.Count - 1
        Else
            ' The list's last view is gone, so its name is dropped from the list names too.
            selectedIndex = Me.ComboBoxListName.SelectedIndex
            Me.ListNamesList.Remove(listName)
            DvApp.SetListNames(Me.Workbook, Me.ListNamesList)
            Me.UpdateComboBoxListName()

            ' With no list names left, nothing is selected and the views list stays empty.
            If Me.ListNamesList.Count <> 0 Then
                If selectedIndex < Me.ListNamesList.Count Then
                    Me.ComboBoxListName.SelectedIndex = selectedIndex
                Else
                    Me.ComboBoxListName.SelectedIndex = Me.ListNamesList.Count - 1
                End If
            End If
        End If
    End Sub

    Private Sub ButtonDeleteAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonDeleteAll.Click
        Dim listName As String = CStr(Me.ComboBoxListName.SelectedItem)
        ' The loop only reads ViewsList; it is cleared afterwards so the enumeration is not
        ' changed mid-loop.
        For Each viewName As String In Me.ViewsList
            DvApp.DeleteView(Me.Workbook, listName, viewName)
        Next
        Me.ViewsList.Clear()
        DvApp.SetViews(Me.Workbook, listName, Me.ViewsList)

        Dim selectedIndex As Integer = Me.ComboBoxListName.SelectedIndex
        ' The list name is removed unconditionally, as the list has no views left.
        Me.ListNamesList.Remove(listName)
        DvApp.SetListNames(Me.Workbook, Me.ListNamesList)

        Me.UpdateListBoxViews()
        Me.UpdateComboBoxListName()

        If Me.ListNamesList.Count <> 0 Then
            If selectedIndex < Me.ListNamesList.Count Then
                Me.ComboBoxListName.SelectedIndex = selectedIndex
            Else
                Me.ComboBoxListName.SelectedIndex = Me.ListNamesList.Count - 1
            End If
        End If
    End Sub

    ''' <summary>
    ''' With no selection (-1), every button but Delete All is off. Example: 3 items with index 2
    ''' selected: Up is on, Down is off because 2 is not below 2.
    ''' </summary>
    Private Sub UpdateButtons()
        Me.ButtonDelete.Enabled = (Me.ListBoxViews.SelectedIndex >= 0)
        Me.ButtonRename.Enabled = Me.ButtonDelete.Enabled
        Me.ButtonUp.Enabled = Me.ButtonDelete.Enabled And (Me.ListBoxViews.SelectedIndex > 0)
        Me.ButtonDown.Enabled = Me.ButtonDelete.Enabled And (Me.ListBoxViews.SelectedIndex < Me.ListBoxViews.Items.Count - 1)
        Me.ButtonDeleteAll.Enabled = (Me.ListBoxViews.Items.Count > 0)
    End Sub

    Private Sub Form_HelpButtonClicked(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.HelpButtonClicked
        AppHelp.ShowHelp(Nothing, System.Windows.Forms.HelpNavigator.TopicId, "1101")
        ' Cancelling stops the form's default help-button behaviour, so only the help topic is
        ' shown.
        e.Cancel = True
    End Sub

    Private Sub Form_HelpRequested(ByVal sender As Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles Me.HelpRequested
        AppHelp.ShowHelp(Nothing, System.Windows.Forms.HelpNavigator.TopicId, "1101")
        ' Marking the event handled keeps it from passing on to the parent.
        hlpevent.Handled = True
    End Sub

    Private Sub ButtonHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonHelp.Click
        ' Shows the same help topic as the title-bar help button and F1.
        AppHelp.ShowHelp(Nothing, System.Windows.Forms.HelpNavigator.TopicId, "1101")
    End Sub

End Class
End Namespace
