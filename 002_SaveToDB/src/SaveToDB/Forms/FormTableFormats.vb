' Shows the table format entries of the active Excel workbook in a grid and lets the user save,
' restore or clear the checked entries in the workbook or in a database, or reset or clear
' formatting on the sheets. On load, the form adds a select-all check box to the grid, fills the
' binding source through DbTableFormatInfo.Load, localizes the captions and then sets which
' buttons are enabled. A click on a check box in the first column is committed at once, so
' CellValueChanged fires and the button states are recomputed. Each action loops over the binding
' source list, acts on rows whose Apply is set, repaints the saved-state columns and reports a
' count; database actions stop at the first failure.
Imports System.ComponentModel
Imports Galtario.Core
Imports Galtario.Data
Imports Excel = Microsoft.Office.Interop.Excel

Namespace SaveToDB.Forms
Friend Class FormTableFormats

    ''' <summary>
    ''' Must be set before the form loads, because LoadTableFormats and EnableAddIn read its
    ''' ActiveWorkbook.
    ''' </summary>
    Friend Property Application As Excel.Application

#Region "Form Load"

    ''' <summary>
    ''' Created in code rather than in the designer; AddCheckBoxSelectAll places it inside the grid
    ''' at the top-left, over the first column.
    ''' </summary>
    Private CheckBoxSelectAll As New CheckBox

    ''' <summary>
    ''' Localization runs before the caption-length check, so the translated captions decide whether
    ''' the fonts shrink, and the button states are set only after the list has been loaded.
    ''' </summary>
    Private Sub Form_Load(sender As Object, e As EventArgs) Handles Me.Load

        Me.AddCheckBoxSelectAll()

        Me.LoadTableFormats()

        LocalizationManager.Load(Me)

        Dim buttons As Button() = {
            ButtonSaveFormatsInWorkbook, ButtonSaveFormatsInDatabase,
            ButtonRestoreFormatsFromWorkbook, ButtonRestoreFormatsFromDatabase,
            ButtonClearFormatsInDatabase, ButtonClearFormatsInWorkbook,
            ButtonApplyDefaultFormat, ButtonClearTableFormat
        }
        For Each buttonX As Button In buttons
            ' If any one caption is longer than 20 characters, all eight buttons get the same
            ' smaller font so they stay uniform, and Exit For stops the scan after the first
            ' match.
            If buttonX.Text.Length > 20 Then
                ' long captions overflow, shrink font-size
                Dim fontSize As Single = CSng(ButtonApplyDefaultFormat.Font.Size - 0.33)
                For Each buttonX2 As Button In buttons
                    buttonX2.Font = New Font(ButtonApplyDefaultFormat.Font.Name, fontSize)
                Next
                Exit For
            End If
        Next

        Me.UpdateTableFormatButtons()

        ' Called after data binding, so the grid already holds its rows when the form is resized.
        FormService.ResizeFormByDataGridView(Me, TableFormats, 30)

    End Sub

    Private Sub LoadTableFormats()
        ' The list is loaded only once; if a DataSource is already bound, nothing is reloaded.
        If Me.TableFormats.DataSource Is Nothing Then
            Me.Cursor = Cursors.WaitCursor
            Try
                ' Fills the binding source's list in place, and the Finally block restores the
                ' cursor even if loading throws.
                DbTableFormatInfo.Load(Me.Application.ActiveWorkbook, Me.DbTableFormatInfoBindingSource.List)

                ' Turning off auto-generation keeps only the designer columns, such as
                ' ColumnSavedInWB and ColumnSavedInDB, whose indexes the action handlers use.
                Me.TableFormats.AutoGenerateColumns = False
                Me.TableFormats.DataSource = Me.DbTableFormatInfoBindingSource

            Finally
                Me.Cursor = Cursors.Default
            End Try
        End If
    End Sub

    Private Sub DataGridView_Leave(ByVal sender As Object, ByVal e As EventArgs) Handles TableFormats.Leave
        ' Clears the highlighted selection once focus leaves the grid.
        DirectCast(sender, DataGridView).ClearSelection()
    End Sub

    Private Sub ButtonCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonCancel.Click
        Me.Close()
    End Sub

    Private Sub ButtonOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonOK.Click
        Me.Close()
    End Sub

    Private Sub AddCheckBoxSelectAll()
        Me.CheckBoxSelectAll.Size = New Size(16, 16)
        ' The vertical offset is 3 with visual styles and 4 without; in classic mode the box also
        ' gets the Control background color.
        Me.CheckBoxSelectAll.Location = New Point(5, If(VisualStyles.VisualStyleInformation.IsEnabledByUser, 3, 4))
        AddHandler CheckBoxSelectAll.CheckedChanged, AddressOf Me.CheckBoxSelectAll_CheckChanged
        If Not VisualStyles.VisualStyleInformation.IsEnabledByUser Then CheckBoxSelectAll.BackColor = SystemColors.Control

        Me.TableFormats.Controls.Add(Me.CheckBoxSelectAll)
    End Sub

    Private Sub CheckBoxSelectAll_CheckChanged(sender As Object, e As EventArgs)

        Dim cbSelectAll As CheckBox = DirectCast(sender, CheckBox)
        ' Writes the same value into column 0 of every row; each write raises CellValueChanged, so
        ' the button states are recomputed, and EndEdit commits the result.
        Dim applyAll As Boolean = cbSelectAll.Checked

        With TableFormats
            For rowIndex As Integer = 0 To .RowCount - 1
                .Item(0, rowIndex).Value = applyAll
            Next
            .EndEdit()
        End With

    End Sub

    Private Sub UpdateTableFormatButtons()
        ' All the flags are shared properties of DbTableFormatInfo, not values read from the grid,
        ' and each button follows its own rule; for example, restoring from the workbook needs
        ' both OnSheetsSelected and InWBSelected.
        ButtonSaveFormatsInWorkbook.Enabled = DbTableFormatInfo.OnSheetsSelected
        ButtonRestoreFormatsFromWorkbook.Enabled = DbTableFormatInfo.OnSheetsSelected And DbTableFormatInfo.InWBSelected
        ButtonClearFormatsInWorkbook.Enabled = DbTableFormatInfo.InWBSelected
        ButtonClearTableFormat.Enabled = DbTableFormatInfo.OnSheetsSelected
        ButtonApplyDefaultFormat.Enabled = DbTableFormatInfo.OnSheetsSelected
        ' Saving to the database needs a source, either on the sheets or in the workbook, and also
        ' needs ToDBSelected.
        ButtonSaveFormatsInDatabase.Enabled = (DbTableFormatInfo.OnSheetsSelected Or DbTableFormatInfo.InWBSelected) And DbTableFormatInfo.ToDBSelected
        ButtonRestoreFormatsFromDatabase.Enabled = DbTableFormatInfo.InDBSelected
        ButtonClearFormatsInDatabase.Enabled = DbTableFormatInfo.InDBSelected And DbTableFormatInfo.ToDBSelected
    End Sub

    ''' <summary>
    ''' Fires when a user clicks on a checkbox
    ''' </summary>
    Private Sub DataGridViewTableFormats_CurrentCellDirtyStateChanged(sender As Object, e As EventArgs) Handles TableFormats.CurrentCellDirtyStateChanged
        ' A check box cell normally commits only when it loses focus; committing while it is dirty
        ' makes CellValueChanged fire at the moment of the click.
        With TableFormats
            ' first column contains checkboxes
            If .IsCurrentCellDirty AndAlso
                .CurrentCell.ColumnIndex = 0 AndAlso .CurrentCell.RowIndex >= 0 Then

                .CommitEdit(DataGridViewDataErrorContexts.Commit)
            End If
        End With
    End Sub

    Private Sub DataGridViewTableFormats_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) _
        Handles TableFormats.CellValueChanged

        ' first column contains checkboxes
        If e.ColumnIndex = 0 Then
            ' Only changes to the check box column affect which buttons are enabled.
            Me.UpdateTableFormatButtons()
        End If

    End Sub

    ''' <summary>
    ''' Runs before the handlers that write into the workbook; if the add-in is not yet enabled for
    ''' it, the code inserts its sheets and then sets Show to False for that workbook.
    ''' </summary>
    Private Sub EnableAddIn()
        Dim wb As Excel.Workbook = Me.Application.ActiveWorkbook
        If Not AddInGlobal.AddInEnabled(wb) Then
            DbSheets.Insert(wb)
            DbSheets.Show(wb) = False
        End If
    End Sub

    Private Sub ButtonClearTableFormat_Click(sender As Object, e As EventArgs) Handles ButtonClearTableFormat.Click
        Dim counter As Integer = 0

        Me.Cursor = Cursors.WaitCursor
        Try
            For Each dbtf As DbTableFormatInfo In Me.DbTableFormatInfoBindingSource.List
                ' And evaluates both operands; rows without a sheet name are skipped, and the
                ' counter counts calls made, not checked results.
                If dbtf.Apply And Not String.IsNullOrEmpty(dbtf.SheetName) Then
                    dbtf.ClearTableFormat()
                    counter += 1
                End If
            Next

            Me.UpdateTableFormatButtons()
        Finally
            Me.Cursor = Cursors.Default
        End Try

        ' Shown after the Finally block, so the cursor is already back to normal; if an exception
        ' is thrown, no message is shown.
        MsgBox(LocalizationManager.GetString("{0} table formats have been cleared", counter), vbInformation)
    End Sub

    Private Sub ButtonApplyDefaultFormat_Click(sender As Object, e As EventArgs) Handles ButtonApplyDefaultFormat.Click
        Dim counter As Integer = 0

        Me.Cursor = Cursors.WaitCursor
        Try
            For Each dbtf As DbTableFormatInfo In Me.DbTableFormatInfoBindingSource.List
                If dbtf.Apply And Not String.IsNullOrEmpty(dbtf.SheetName) Then
                    dbtf.ApplyDefaultFormat()
                    counter += 1
                End If
            Next

            Me.UpdateTableFormatButtons()
        Finally
            Me.Cursor = Cursors.Default
        End Try

        ' Rows are chosen by the same rule as in clearing: Apply set and a non-empty sheet name.
        MsgBox(LocalizationManager.GetString("{0} table have been formatted with defaults", counter), vbInformation)
    End Sub

    Private Sub ButtonSaveFormatsInWorkbook_Click(sender As Object, e As EventArgs) Handles ButtonSaveFormatsInWorkbook.Click
        Me.EnableAddIn()

        Dim counter As Integer = 0

        Me.Cursor = Cursors.WaitCursor
        Try
            For Each dbtf As DbTableFormatInfo In Me.DbTableFormatInfoBindingSource.List
                If dbtf.Apply And Not String.IsNullOrEmpty(dbtf.SheetName) Then
                    dbtf.SaveInWorkbook()
                    counter += 1
                End If
            Next

            ' Repaints the saved-in-workbook column so its cells show the updated flags.
            Me.TableFormats.InvalidateColumn(Me.ColumnSavedInWB.Index)

            Me.UpdateTableFormatButtons()
        Finally
            Me.Cursor = Cursors.Default
        End Try

        MsgBox(LocalizationManager.GetString("{0} table formats have been successfully saved in the workbook", counter), vbInformation)
    End Sub

    Private Sub ButtonRestoreFormatsFromWorkbook_Click(sender As Object, e As EventArgs) Handles ButtonRestoreFormatsFromWorkbook.Click
        Dim counter As Integer = 0

        Me.Cursor = Cursors.WaitCursor
        Try
            For Each dbtf As DbTableFormatInfo In Me.DbTableFormatInfoBindingSource.List
                ' A row is restored only if it is checked, has a copy saved in the workbook and is
                ' bound to a sheet.
                If dbtf.Apply And dbtf.SavedInWB And Not String.IsNullOrEmpty(dbtf.SheetName) Then
                    dbtf.LoadFromWorkbook()
                    counter += 1
                End If
            Next

            Me.UpdateTableFormatButtons()
        Finally
            Me.Cursor = Cursors.Default
        End Try

        MsgBox(LocalizationManager.GetString("{0} table formats have been successfully restored from the workbook", counter), vbInformation)
    End Sub

    Private Sub ButtonClearFormatsInWorkbook_Click(sender As Object, e As EventArgs) Handles ButtonClearFormatsInWorkbook.Click
        ' Only Yes goes ahead; No and Cancel both do nothing, and No is the default button.
        If MsgBox(LocalizationManager.GetString("This action will delete the selected table formats in this workbook.\r\nAre you sure?"),
                  vbYesNoCancel + vbExclamation + vbDefaultButton2) = vbYes Then

            Dim counter As Integer = 0

            Me.Cursor = Cursors.WaitCursor
            Try
                For Each dbtf As DbTableFormatInfo In Me.DbTableFormatInfoBindingSource.List
                    ' No sheet-name check here, so saved entries without a sheet can also be
                    ' cleared.
                    If dbtf.Apply And dbtf.SavedInWB Then
                        dbtf.ClearInWorkbook()
                        counter += 1
                    End If
                Next

                Me.TableFormats.InvalidateColumn(Me.ColumnSavedInWB.Index)

                Me.UpdateTableFormatButtons()
            Finally
                Me.Cursor = Cursors.Default
            End Try

            MsgBox(LocalizationManager.GetString("{0} table formats have been cleared in the workbook", counter), vbInformation)

        End If
    End Sub

    Private Sub ButtonClearFormatsInDatabase_Click(sender As Object, e As EventArgs) Handles ButtonClearFormatsInDatabase.Click
        If MsgBox(LocalizationManager.GetString("This action will delete the selected table formats in the database.\r\nAre you sure?"),
                  vbYesNoCancel + vbExclamation + vbDefaultButton2) = vbYes Then

            Dim counter As Integer = 0

            Me.Cursor = Cursors.WaitCursor
            Try
                For Each dbtf As DbTableFormatInfo In Me.DbTableFormatInfoBindingSource.List
                    ' And evaluates every operand, so Connection is read for every row, including
                    ' unchecked ones; rows need a non-empty DbFormatSaveQuery and a copy saved in
                    ' the database.
                    If dbtf.Apply And Not String.IsNullOrEmpty(dbtf.Connection.DbFormatSaveQuery) And dbtf.SavedInDB Then
                        ' The first failure shows the loader's last message and stops the loop;
                        ' rows processed before it stay cleared, and the final count covers only
                        ' those rows.
                        If Not dbtf.ClearInDatabase() Then
                            DbLoader.ShowLastMessage()
                            Exit For
                        Else
                            counter += 1
                        End If
                    End If
                Next

                Me.TableFormats.InvalidateColumn(Me.ColumnSavedInDB.Index)

                Me.UpdateTableFormatButtons()
            Finally
                Me.Cursor = Cursors.Default
            End Try

            MsgBox(LocalizationManager.GetString("{0} table formats have been successfully cleared in the database", counter), vbInformation)

        End If
    End Sub

    Private Sub ButtonSaveFormatsInDatabase_Click(sender As Object, e As EventArgs) Handles ButtonSaveFormatsInDatabase.Click
        Me.EnableAddIn()

        ' Starts as False and is shared by all rows; after the loop it decides whether the warning
        ' text and icon are used.
        Dim isPivotTablesSkipped As Boolean
        Dim counter As Integer = 0

        Me.Cursor = Cursors.WaitCursor
        Try
            For Each dbtf As DbTableFormatInfo In Me.DbTableFormatInfoBindingSource.List
                If dbtf.Apply And Not String.IsNullOrEmpty(dbtf.Connection.DbFormatSaveQuery) Then
                    ' The workbook copy is written before the database attempt, so it stays even
                    ' when the database save then fails.
                    dbtf.SaveInWorkbook()
                    If Not dbtf.SaveInDatabase(isPivotTablesSkipped) Then
                        DbLoader.ShowLastMessage()
                        Exit For
                    Else
                        counter += 1
                    End If
                End If
            Next

            ' Both saved-state columns may have changed, so both are repainted.
            Me.TableFormats.InvalidateColumn(Me.ColumnSavedInWB.Index)
            Me.TableFormats.InvalidateColumn(Me.ColumnSavedInDB.Index)

            Me.UpdateTableFormatButtons()
        Finally
            Me.Cursor = Cursors.Default
        End Try

        Dim msg As String = LocalizationManager.GetString("{0} table formats have been successfully saved to the database", counter)
        ' When pivot views were skipped, the note is appended and the message uses the exclamation
        ' icon instead of the information icon.
        If isPivotTablesSkipped Then
            msg += "." & vbCrLf & vbCrLf & LocalizationManager.GetString(
                "But pivot table views have been skipped as SaveToDB Express does not support this feature. " &
                "To save pivot table views, you may upgrade your edition to SaveToDB Personal or SaveToDB Enterprise.")
            MsgBox(msg, vbExclamation)
        Else
            MsgBox(msg, vbInformation)
        End If
    End Sub

    Private Sub ButtonRestoreFormatsFromDatabase_Click(sender As Object, e As EventArgs) Handles ButtonRestoreFormatsFromDatabase.Click
        Me.EnableAddIn()

        Dim counter As Integer = 0

        Me.Cursor = Cursors.WaitCursor
        Try
            For Each dbtf As DbTableFormatInfo In Me.DbTableFormatInfoBindingSource.List
                If dbtf.Apply And dbtf.SavedInDB Then
                    ' On a failure the loop stops after showing the message; rows restored before
                    ' that keep their formats.
                    If Not dbtf.LoadFromDatabase() Then
                        DbLoader.ShowLastMessage()
                        Exit For
                    Else
                        ' we have to call LoadFromWorkbook as transition from db to wb suggest not to restore formats as non-saved
                        dbtf.LoadFromWorkbook()
                        counter += 1
                    End If
                End If
            Next

            ' Only the workbook column is repainted after restoring from the database.
            Me.TableFormats.InvalidateColumn(Me.ColumnSavedInWB.Index)

            Me.UpdateTableFormatButtons()
        Finally
            Me.Cursor = Cursors.Default
        End Try

        MsgBox(LocalizationManager.GetString("{0} table formats have been successfully restored from the database", counter), vbInformation)
    End Sub

#End Region

#Region "Help Handler"
    ''' <summary>
    ''' One fixed topic is used by all three help entry points.
    ''' </summary>
    Private Shared Function GetTopicID() As String
        Return "1016"
    End Function

    Private Sub Form_HelpButtonClicked(ByVal sender As Object, ByVal e As CancelEventArgs) _
        Handles Me.HelpButtonClicked
        AppHelp.ShowHelp(Nothing, HelpNavigator.TopicId, GetTopicID())
        ' Cancelling stops the form from entering its default help mode after the title-bar help
        ' button is clicked.
        e.Cancel = True
    End Sub

    Private Sub Form_HelpRequested(ByVal sender As Object, ByVal hlpevent As HelpEventArgs) _
        Handles Me.HelpRequested
        AppHelp.ShowHelp(Nothing, HelpNavigator.TopicId, GetTopicID())
        ' Marking the event handled keeps it from being passed on to the parent controls.
        hlpevent.Handled = True
    End Sub

    Private Sub ButtonHelp_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonHelp.Click
        ' Opens the same help topic as F1 and the title-bar help button.
        AppHelp.ShowHelp(Nothing, HelpNavigator.TopicId, GetTopicID())
    End Sub
#End Region

End Class
End Namespace
