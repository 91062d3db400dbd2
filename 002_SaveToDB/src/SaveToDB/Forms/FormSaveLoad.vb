' Lists the workbook's database-connected tables and either saves their pending changes or reloads
' them, one table at a time on a background worker. DialogMode, Workbook and optionally Sheets
' must be set before the form loads, because the load handler uses them to fill the grid's binding
' source with DbListObjectInfo rows. Start copies the checked rows into a queue. RunNextTask takes
' the head of that queue and hands it to the worker, and the completion handler calls RunNextTask
' again, so the chain runs until the queue is empty or a cancel is seen. IsRunning controls the
' buttons and blocks closing, while IsCanceling is only checked between tables.
Imports Microsoft.Office.Interop

Imports Galtario.Data
Imports Galtario.Core

Namespace SaveToDB.Forms
''' <summary>
''' The form for table data saving.
''' </summary>
Partial Public Class FormSaveLoad
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Dialog mode to control display and legeng.
    ''' </summary>
    Friend Enum FormSaveLoadMode
        ''' <summary>
        ''' Not initialized.
        ''' </summary>
        NotInitialized = 0
        ''' <summary>
        ''' Save mode
        ''' </summary>
        Save
        ''' <summary>
        ''' Load (Reload) mode
        ''' </summary>
        Load
    End Enum

    ''' <summary>
    ''' Must be Save or Load before the form is shown. With NotInitialized the grid stays empty, the
    ''' captions keep their designer text, and help falls back to the Save topic.
    ''' </summary>
    Friend Property DialogMode As FormSaveLoadMode = FormSaveLoadMode.NotInitialized

    ''' <summary>
    ''' Workbook whose tables are listed. It must be set before the form loads, because LoadObjects
    ''' enumerates it.
    ''' </summary>
    Friend Property Workbook As Excel.Workbook

    ''' <summary>
    ''' Sheet names, compared ignoring case, that limit which tables Load mode lists. An empty set
    ''' means every sheet, and Save mode ignores the set.
    ''' </summary>
    Friend ReadOnly Property Sheets As ISet(Of String)
        Get
            Return _Sheets
        End Get
    End Property

    Private _Sheets As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Queue of checked rows still to process. The head is removed when its work starts, and the
    ''' whole queue is cleared on cancel or abort.
    ''' </summary>
    Private TaskObjects As New List(Of DbListObjectInfo)
    ''' <summary>
    ''' True from the first dispatched table until the queue empties or is canceled. It drives
    ''' UpdateButtons and blocks Close.
    ''' </summary>
    Private IsRunning As Boolean = False
    ''' <summary>
    ''' Set by Cancel and read only at the top of RunNextTask, so the table currently on the worker
    ''' always finishes.
    ''' </summary>
    Private IsCanceling As Boolean = False

    ''' <summary>
    ''' Lists only connected, editable tables. Changed tables are pre-checked, and unchanged ones
    ''' show a status and stay unchecked.
    ''' </summary>
    Private Sub LoadObjectsForSave()

        Dim statusHasNoChanges As String = LocalizationManager.GetString("Has no changes")

        For Each lo As DbListObject In DbListObjects.GetListObjects(Workbook)
            If lo.IsConnectedTable AndAlso lo.IsEditable Then
                Dim info As DbListObjectInfo = New DbListObjectInfo(lo)
                If Not lo.HasChanges Then
                    info.Status = statusHasNoChanges
                Else
                    'Select the modified tables by default.
                    info.Apply = True
                End If
                BindingSourceDbListObjectInfo.Add(info)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Lists every connected table on the chosen sheets, all pre-checked. Tables with unsaved edits
    ''' are flagged because reloading them will prompt.
    ''' </summary>
    Private Sub LoadObjectsForLoad()

        Dim statusHasChanges As String = LocalizationManager.GetString("Has unsaved changes")

        For Each lo As DbListObject In DbListObjects.GetListObjects(Workbook)
            If lo.IsConnectedTable Then
                If Sheets.Count <= 0 OrElse Sheets.Contains(lo.Worksheet.Name) Then
                    Dim info As DbListObjectInfo = New DbListObjectInfo(lo)
                    info.Apply = True
                    If lo.HasChanges Then
                        info.Status = statusHasChanges
                    End If
                    BindingSourceDbListObjectInfo.Add(info)
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Resets the shared applied counter and empties the list, then fills it for the current mode.
    ''' Any other mode leaves the grid empty.
    ''' </summary>
    Private Sub LoadObjects()

        DbListObjectInfo.AppliedCount = 0
        BindingSourceDbListObjectInfo.Clear()

        Select Case DialogMode
            Case FormSaveLoadMode.Save
                LoadObjectsForSave()
            Case FormSaveLoadMode.Load
                LoadObjectsForLoad()
        End Select

    End Sub

    Private Sub Form_Load(sender As Object, e As EventArgs) Handles Me.Load

        'Must do this before LoadObjects.
        AddCheckBoxSelectAll()

        LoadObjects()

        TableObjects.AutoGenerateColumns = False
        TableObjects.DataSource = Me.BindingSourceDbListObjectInfo

        ' Checked only when every row is applied. For example, in Save mode with 3 rows of which 2
        ' changed, 2 <> 3 leaves it unchecked, while an empty grid gives 0 = 0 and checks it.
        ' Changing the box raises its handler, which rewrites the rows.
        CheckBoxSelectAll.Checked = DbListObjectInfo.AppliedCount = BindingSourceDbListObjectInfo.List.Count

        LocalizationManager.Load(Me)
        FormService.ResizeFormByDataGridView(Me, TableObjects)

        Select Case DialogMode
            Case FormSaveLoadMode.Save
                ButtonStart.Text = LocalizationManager.GetString("Save")
                Me.Text = LocalizationManager.GetString("Save Data Changes")
            Case FormSaveLoadMode.Load
                ButtonStart.Text = LocalizationManager.GetString("Load")
                Me.Text = LocalizationManager.GetString("Reload Table Data")
        End Select
        UpdateButtons()

    End Sub

    ''' <summary>
    ''' Does not stop the worker. The flag takes effect at the next RunNextTask call, after the
    ''' current table completes.
    ''' </summary>
    Private Sub ButtonCancel_Click(sender As Object, e As EventArgs) Handles ButtonCancel.Click

        If IsRunning Then
            'Setting IsCanceling will cancel pending tasks.
            IsCanceling = True
        End If
    End Sub

    Private Sub ButtonOK_Click(sender As Object, e As EventArgs) Handles ButtonStart.Click
        RunTaskAsync()
    End Sub

    ''' <summary>
    ''' Ignored while a table is being processed, so the form cannot close under a running worker.
    ''' </summary>
    Private Sub ButtonClose_Click(sender As Object, e As EventArgs) Handles ButtonFinish.Click
        If Not IsRunning Then
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' While idle, Start is enabled only if at least one row is checked.
    ''' </summary>
    Private Sub UpdateButtons()

        If IsRunning Then
            ButtonStart.Enabled = False
            ButtonCancel.Enabled = True
            ButtonFinish.Enabled = False
        Else
            ButtonStart.Enabled = DbListObjectInfo.AppliedCount > 0
            ButtonCancel.Enabled = False
            ButtonFinish.Enabled = True
        End If

    End Sub

    Private Sub TableObjects_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles TableObjects.CellValueChanged
        ' Column 0 is the apply check box column.
        If e.ColumnIndex = 0 Then UpdateButtons()
    End Sub

    ''' <summary>
    ''' Commits a check box click at once, so CellValueChanged fires immediately and the Start
    ''' button follows the click instead of waiting for the cell to lose focus.
    ''' </summary>
    Private Sub TableObjects_CurrentCellDirtyStateChanged(sender As Object, e As EventArgs) Handles TableObjects.CurrentCellDirtyStateChanged

        With TableObjects
            If .IsCurrentCellDirty AndAlso _
               .CurrentCell.ColumnIndex = 0 AndAlso _
               .CurrentCell.RowIndex >= 0 Then

                .CommitEdit(DataGridViewDataErrorContexts.Commit)
            End If
        End With

    End Sub

    ''' <summary>
    ''' Cancels every grid data error so no error dialog is shown.
    ''' </summary>
    Private Sub TableObjects_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles TableObjects.DataError
        'Avoid error from clicking on the select all check box.
        'INVALID_PARAMETER_VALUE: Value of '1' is not valid for 'Index'.
        e.Cancel = True
    End Sub

    ''' <summary>
    ''' Status and Apply are changed on the info objects in code, so the columns are repainted to
    ''' show the new values.
    ''' </summary>
    Private Sub UpdateTableObjects()
        TableObjects.InvalidateColumn(ColumnApply.Index)
        TableObjects.InvalidateColumn(ColumnStatus.Index)
        TableObjects.InvalidateColumn(ColumnObject.Index)
    End Sub

    ''' <summary>
    ''' Detaches the handler while clearing the box, so unchecking it does not also uncheck every
    ''' row.
    ''' </summary>
    Private Sub UncheckSelectAll()
        RemoveHandler CheckBoxSelectAll.CheckedChanged, AddressOf Me.CheckBoxSelectAll_CheckChanged
        CheckBoxSelectAll.Checked = False
        AddHandler CheckBoxSelectAll.CheckedChanged, AddressOf Me.CheckBoxSelectAll_CheckChanged
    End Sub

    ''' <summary>
    ''' Runs on the worker thread. The answer to the reload prompt, stored in SaveBeforeReload,
    ''' chooses between saving first and a plain query reload. Exceptions become the row status, so
    ''' the worker itself never faults and the queue continues.
    ''' </summary>
    Private Shared Sub ReloadTable(ByVal info As DbListObjectInfo)

        Try
            info.UpdateListObject()

            Dim statusMessage As String = Nothing
            If info.SaveBeforeReload Then
                DbDataTable.SaveChanges(info.DbListObject, True, False, statusMessage)
            Else
                DbDataTable.ReloadQuery(info.DbListObject, True, False, statusMessage)
            End If
            info.Status = statusMessage

        Catch ex As Exception
            info.Status = ex.Message
        End Try

    End Sub

    ''' <summary>
    ''' Runs on the worker thread. An exception is stored as the status instead of ending the queue.
    ''' </summary>
    Private Shared Sub SaveTable(ByVal info As DbListObjectInfo)

        Try
            Dim statusMessage As String = Nothing
            DbDataTable.SaveChanges(info.DbListObject, True, False, statusMessage)
            info.Status = statusMessage

        Catch ex As Exception
            info.Status = ex.Message
        End Try

    End Sub

    ''' <summary>
    ''' Snapshots the checked rows in list order. A second click while running is ignored.
    ''' </summary>
    Private Sub RunTaskAsync()

        If IsRunning Then Exit Sub

        TaskObjects.Clear()

        'Load the pending tasks.
        For Each info As DbListObjectInfo In BindingSourceDbListObjectInfo.List
            If info.Apply Then
                TaskObjects.Add(info)
            End If
        Next

        RunNextTask()

    End Sub

    ''' <summary>
    ''' Marks every table still queued as canceled. The table that just finished was already
    ''' dequeued, so it keeps its own result.
    ''' </summary>
    Private Sub UpdateCancelStatus()

        Dim statusMessage As String = LocalizationManager.GetString("Canceled")

        For Each info As DbListObjectInfo In TaskObjects
            info.Status = statusMessage
        Next

        UpdateTableObjects()

    End Sub

    ''' <summary>
    ''' Cancel is checked before the empty-queue case, so a cancel requested during the last table
    ''' still shows as a cancel.
    ''' </summary>
    Private Sub RunNextTask()

        If IsCanceling Then
            'Handle the canceling.
            IsCanceling = False
            IsRunning = False
            UpdateCancelStatus()
            UncheckSelectAll()
            TaskObjects.Clear()
            UpdateButtons()
            Exit Sub
        End If

        If TaskObjects.Count = 0 Then
            'There are no more pending tasks.
            IsRunning = False
            UncheckSelectAll()
            UpdateButtons()
            Exit Sub
        End If

        IsRunning = True

        'Get the next object and save or reload.
        Dim info As DbListObjectInfo = TaskObjects(0)
        ' In Load mode a table is dequeued only after the prompt. If Cancel is pressed on table B
        ' of A, B, C, then A keeps its result and B and C both show Canceled. Any answer other
        ' than No or Cancel saves before reloading.
        Select Case DialogMode
            Case FormSaveLoadMode.Save
                TaskObjects.RemoveAt(0)
                info.Status = LocalizationManager.GetString("Saving...")

            Case FormSaveLoadMode.Load
                If info.DbListObject.HasChanges Then
                    Select Case MsgBox(LocalizationManager.GetString("Save the unsaved data of the table {0} before reload?",
                                                                     info.DbListObject.TranslatedName), MsgBoxStyle.Question Or MsgBoxStyle.YesNoCancel)
                        Case MsgBoxResult.Cancel
                            UpdateCancelStatus()
                            UncheckSelectAll()
                            TaskObjects.Clear()
                            IsRunning = False
                            UpdateButtons()
                            Exit Sub
                        Case MsgBoxResult.No
                            info.SaveBeforeReload = False
                        Case Else
                            info.SaveBeforeReload = True
                    End Select
                End If
                TaskObjects.RemoveAt(0)
                info.Status = LocalizationManager.GetString("Loading...")
        End Select

        UpdateTableObjects()
        UpdateButtons()

        ' Processes one table off the UI thread. The completion handler then continues the chain.
        BackgroundWorkerSaveLoad.RunWorkerAsync(info)

    End Sub

    ''' <summary>
    ''' Header check box placed inside the grid over column 0. Its vertical offset and background
    ''' depend on whether visual styles are enabled.
    ''' </summary>
    Private CheckBoxSelectAll As CheckBox = New CheckBox
    Private Sub AddCheckBoxSelectAll()

        CheckBoxSelectAll.Size = New Size(16, 16)
        CheckBoxSelectAll.Location = New Point(5, If(Windows.Forms.VisualStyles.VisualStyleInformation.IsEnabledByUser, 3, 4))
        AddHandler CheckBoxSelectAll.CheckedChanged, AddressOf Me.CheckBoxSelectAll_CheckChanged
        If Not Windows.Forms.VisualStyles.VisualStyleInformation.IsEnabledByUser Then
            CheckBoxSelectAll.BackColor = SystemColors.Control
        End If

        Me.TableObjects.Controls.Add(CheckBoxSelectAll)

    End Sub

    ''' <summary>
    ''' In Save mode, checking the box selects only rows with changes. Unchecking it, or checking it
    ''' in Load mode, sets every row to the same value. Grid row N is read from binding list item N.
    ''' </summary>
    Private Sub CheckBoxSelectAll_CheckChanged(sender As Object, e As EventArgs)

        Dim checked As Boolean = CType(sender, CheckBox).Checked

        With TableObjects
            If checked AndAlso DialogMode = FormSaveLoadMode.Save Then

                'Find the rows having changes.
                For row As Integer = 0 To .RowCount - 1
                    .Item(0, row).Value = CType(Me.BindingSourceDbListObjectInfo.List(row), DbListObjectInfo).DbListObject.HasChanges
                Next

            Else
                For row As Integer = 0 To .RowCount - 1
                    .Item(0, row).Value = checked
                Next
            End If

            .EndEdit()

        End With

        'Reevaluate tne enabled buttons.
        UpdateButtons()

    End Sub

    ''' <summary>
    ''' The same info object is returned as the result. DialogMode is read from the worker thread.
    ''' </summary>
    Private Sub BackgroundWorkerSaver_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorkerSaveLoad.DoWork

        'E.result is used in the RunWorkerCompleted event to pass the same object. So we need to set e.result too else it is Null.

        e.Result = e.Argument
        Select Case DialogMode
            Case FormSaveLoadMode.Save
                SaveTable(CType(e.Argument, DbListObjectInfo))
            Case FormSaveLoadMode.Load
                ReloadTable(CType(e.Argument, DbListObjectInfo))
        End Select

    End Sub

    ''' <summary>
    ''' Runs on the UI thread. An empty status means the save or reload reported nothing, which is
    ''' shown as OK, and the row is unchecked so a later Start skips it. Any message leaves the row
    ''' checked for retry.
    ''' </summary>
    Private Sub BackgroundWorkerSaver_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorkerSaveLoad.RunWorkerCompleted

        With CType(e.Result, DbListObjectInfo)
            If e.Error IsNot Nothing Then
                .Status = e.Error.Message
            ElseIf String.IsNullOrEmpty(.Status) Then
                .Status = "OK"
                .Apply = False
            End If
            .UpdateListObject()
        End With

        UpdateTableObjects()

        RunNextTask()

    End Sub

    ''' <summary>
    ''' Cancelling the event suppresses the default context-help cursor mode.
    ''' </summary>
    Private Sub Form_HelpButtonClicked(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.HelpButtonClicked

        AppHelp.ShowHelp(Nothing, Windows.Forms.HelpNavigator.TopicId, GetTopicID)
        e.Cancel = True

    End Sub

    ''' <summary>
    ''' Marking the event handled stops it from propagating to parent controls.
    ''' </summary>
    Private Sub Form_HelpRequested(sender As System.Object, hlpevent As System.Windows.Forms.HelpEventArgs) Handles Me.HelpRequested

        AppHelp.ShowHelp(Nothing, Windows.Forms.HelpNavigator.TopicId, GetTopicID)
        hlpevent.Handled = True

    End Sub

    Private Sub ButtonHelp_Click(sender As Object, e As EventArgs) Handles ButtonHelp.Click

        AppHelp.ShowHelp(Nothing, Windows.Forms.HelpNavigator.TopicId, GetTopicID)

    End Sub

    ''' <summary>
    ''' Maps the mode to a help topic, and any unexpected mode uses the Save topic.
    ''' </summary>
    Private Function GetTopicID() As String

        Dim topicID As String
        Select Case DialogMode
            Case FormSaveLoadMode.Save
                topicID = "1031"
            Case FormSaveLoadMode.Load
                topicID = "1032"
            Case Else
                topicID = "1031"
        End Select

        Return topicID

    End Function

End Class
End Namespace
