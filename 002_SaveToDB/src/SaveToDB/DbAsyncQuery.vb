' Runs database queries one at a time on a BackgroundWorker and shows each result either in the
' Excel task pane or in a floating window. RunQuery and RunLastQuery start the worker if it is
' idle, or otherwise queue the request. DoWork fills the request's DataTable, and the completion
' handler reports any error, displays the result, then starts the next pending request. Queued
' "last" requests always go before plain ones. Queue checks and worker starts happen under one
' shared lock, and the list of open result windows is shared by all instances.
Imports System.ComponentModel
Imports Galtario.Core

Namespace SaveToDB
    Public Class DbAsyncQuery : Implements IDisposable

        Friend Worker As BackgroundWorker
        ''' <summary>
        ''' Shared, so this lock serializes queue checks and worker starts across every instance,
        ''' even though each instance has its own queues.
        ''' </summary>
        Private Shared CriticalLock As New Object 'used to get single threaded access to critical code
        ''' <summary>
        ''' Send runs its delegate on the thread that created this object, so the instance must be
        ''' constructed on the UI thread for form and Excel calls to land there.
        ''' </summary>
        Private Context As New System.Windows.Forms.WindowsFormsSynchronizationContext
        ''' <summary>
        ''' Result windows that GetForm can reuse by caption; disposed entries stay until the next
        ''' GetForm scan removes them.
        ''' </summary>
        Private Shared Forms As New List(Of System.Windows.Forms.Form)

        ''' <summary>
        ''' One request: display options plus the table that DoWork fills on the worker thread and
        ''' the completion handler reads back.
        ''' </summary>
        Private Class QueryTask
            Public Property ListObject As Microsoft.Office.Interop.Excel.ListObject
            Public Property Name As String
            Public Property Caption As String
            Public Property ConnectionInfo As DbConnectedObjectInfo
            Public Property Data As DataTable
            Public Property LastMessage As String
            Public Property IsTaskPane As Boolean
            Public Property ReUse As Boolean
            Public Property IsOnTop As Boolean
            Public Property Transpose As FormGrid.ShowDataMode

            Public Sub New(ByVal lo As Microsoft.Office.Interop.Excel.ListObject, ByVal name As String, ByVal caption As String, ByVal connectionInfo As DbConnectedObjectInfo, ByVal isTaskPane As Boolean, ByVal isOnTop As Boolean, ByVal reUse As Boolean, ByVal transpose As FormGrid.ShowDataMode)
                Me.ListObject = lo
                Me.Name = name
                Me.Caption = caption
                Me.ConnectionInfo = connectionInfo
                Me.Data = New DataTable()
                ' Makes culture-sensitive table operations such as sorting and filtering
                ' independent of the user's regional settings.
                Me.Data.Locale = Globalization.CultureInfo.InvariantCulture
                Me.ReUse = reUse
                Me.IsTaskPane = isTaskPane
                Me.IsOnTop = isOnTop
                Me.Transpose = transpose
            End Sub
        End Class

        ''' <summary>
        ''' Plain requests, run in arrival order.
        ''' </summary>
        Private QueryQueue As New Queue(Of QueryTask)
        ''' <summary>
        ''' Keys of pending RunLastQuery requests, in order of first arrival; LastQueryTasks holds
        ''' the newest request for each key.
        ''' </summary>
        Private LastQueryQueue As New Queue(Of String)
        Private LastQueryTasks As New Dictionary(Of String, QueryTask)

        Public Sub New()
            Me.Worker = New ComponentModel.BackgroundWorker
            AddHandler Me.Worker.DoWork, AddressOf Me.BackgroundWorkerQuery_DoWork
            AddHandler Me.Worker.RunWorkerCompleted, AddressOf Me.BackgroundWorkerQuery_RunWorkerCompleted
        End Sub

        Friend Sub RunQuery(ByVal lo As Microsoft.Office.Interop.Excel.ListObject, ByVal name As String, ByVal caption As String, ByVal connectionInfo As DbConnectedObjectInfo, ByVal isTaskPane As Boolean, ByVal isOnTop As Boolean, ByVal reUse As Boolean, transpose As FormGrid.ShowDataMode)
            Dim asyncQuery = New QueryTask(lo, name, caption, connectionInfo, isTaskPane, isOnTop, reUse, transpose)
            ' Testing IsBusy and starting inside the lock stops two callers from both seeing an
            ' idle worker, since RunWorkerAsync throws when the worker is already busy.
            SyncLock CriticalLock
                If Me.Worker.IsBusy Then
                    Me.QueryQueue.Enqueue(asyncQuery)
                Else
                    Me.Worker.RunWorkerAsync(asyncQuery)
                End If
            End SyncLock
        End Sub

        Friend Sub RunLastQuery(ByVal lo As Microsoft.Office.Interop.Excel.ListObject, ByVal name As String, ByVal caption As String, ByVal connectionInfo As DbConnectedObjectInfo, ByVal isTaskPane As Boolean, ByVal isOnTop As Boolean, ByVal reUse As Boolean, transpose As FormGrid.ShowDataMode)
            Dim asyncQuery = New QueryTask(lo, name, caption, connectionInfo, isTaskPane, isOnTop, reUse, transpose)

            SyncLock CriticalLock
                If Me.Worker.IsBusy Then
                    ' For a list object named "Table1" and query "Totals" the key is
                    ' "Table1_Totals"; a repeat request while busy replaces the pending one but
                    ' keeps its place in the queue.
                    Dim k = lo.Name & "_" & name
                    If Not Me.LastQueryTasks.ContainsKey(k) Then Me.LastQueryQueue.Enqueue(k)
                    Me.LastQueryTasks(k) = asyncQuery
                Else

                    Me.Worker.RunWorkerAsync(asyncQuery)
                End If
            End SyncLock
        End Sub

        Private Sub BackgroundWorkerQuery_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
            Dim asyncQuery = DirectCast(e.Argument, QueryTask)
            ' On failure the loader's message is copied into the task so the completion handler
            ' can show it.
            If Not DbLoader.LoadDataToDataTable(asyncQuery.ConnectionInfo, asyncQuery.Data) Then
                asyncQuery.LastMessage = DbLoader.LastMessage
            End If

            e.Result = asyncQuery
        End Sub

        Private Sub BackgroundWorkerQuery_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
            Dim result As Boolean
            Dim bw = TryCast(sender, BackgroundWorker)

            Dim mq As QueryTask = Nothing
            If bw IsNot Nothing Then
                ' When DoWork throws, e.Error is set, and e.Result must not be read because it
                ' would rethrow.
                If e.Error IsNot Nothing Then
                    MsgBox(e.Error.Message, MsgBoxStyle.Exclamation)
                ElseIf e.Cancelled Then
                Else
                    Dim asyncQuery = DirectCast(e.Result, QueryTask)
                    If Not String.IsNullOrEmpty(asyncQuery.LastMessage) Then
                        MsgBox(asyncQuery.LastMessage, MsgBoxStyle.Exclamation)
                        result = False
                    Else
                        result = ShowQueryResult(asyncQuery)

                    End If
                End If

                ' The worker has already finished by the time this handler runs, so it normally
                ' reads as not busy here. The check only matters if a caller started it again
                ' first. Pending last-query requests are taken before plain ones.
                SyncLock CriticalLock
                    If Not Me.Worker.IsBusy Then
                        If Me.LastQueryQueue.Count > 0 Then
                            Dim k = Me.LastQueryQueue.Dequeue
                            mq = Me.LastQueryTasks(k)
                            Me.LastQueryTasks.Remove(k)
                        ElseIf QueryQueue.Count > 0 Then
                            mq = Me.QueryQueue.Dequeue
                        End If
                    End If
                    If Not mq Is Nothing Then Me.Worker.RunWorkerAsync(mq)
                End SyncLock
            End If

        End Sub

        ''' <summary>
        ''' Chooses the display by the table's shape and returns False only for an empty or null
        ''' result. For example, 1 column by 3 rows goes to the grid, a 1 by 1 cell holding 42 is
        ''' shown as the text "42", and 0 rows clears the pane part or shows "OK".
        ''' </summary>
        Private Function ShowQueryResult(ByVal task As QueryTask) As Boolean
            Dim result As DataTable
            result = task.Data
            If result.Columns.Count > 1 OrElse result.Rows.Count > 1 Then
                ' Send blocks until the UI thread has run the delegate, so task.Data is not
                ' touched elsewhere meanwhile.
                Context.Send(Sub()
                                 If task.IsTaskPane Then
                                     TaskPaneManager.AddTable(task.ListObject, task.Name, task.Caption, result, task.Transpose)
                                 Else
                                     ShowForm(task.Caption, task.ConnectionInfo.CommandText, result, task.ReUse, task.IsOnTop, task.Transpose)
                                 End If
                             End Sub, Nothing)
                Return True
            ElseIf result.Columns.Count = 0 OrElse result.Rows.Count = 0 OrElse result.Rows(0).IsNull(0) Then
                Context.Send(Sub()
                                 If task.IsTaskPane Then
                                     TaskPaneManager.ClearTaskParts(task.ListObject, New String() {task.Name})
                                 Else
                                     ShowForm(task.Caption, task.ConnectionInfo.CommandText, "OK", task.ReUse, task.IsOnTop)
                                 End If
                             End Sub, Nothing)
                Return False
            ElseIf TypeOf result.Rows(0)(0) Is Byte() Then 'image
                Context.Send(Sub()
                                 If task.IsTaskPane Then
                                     TaskPaneManager.AddPicture(task.ListObject, task.Name, task.Caption, DirectCast(result.Rows(0)(0), Byte()))
                                 Else
                                     ShowForm(task.Caption, task.ConnectionInfo.CommandText, DirectCast(result.Rows(0)(0), Byte()), task.ReUse, task.IsOnTop)
                                 End If
                             End Sub, Nothing)
                Return True
            Else  'single value
                Context.Send(Sub()
                                 If task.IsTaskPane Then
                                     ' CStr converts using the current culture, so numbers and
                                     ' dates appear in the user's format.
                                     TaskPaneManager.AddText(task.ListObject, task.Name, task.Caption, CStr(result.Rows(0)(0)))
                                 Else
                                     ShowForm(task.Caption, task.ConnectionInfo.CommandText, CStr(result.Rows(0)(0)), task.ReUse, task.IsOnTop)
                                 End If
                             End Sub, Nothing)
                Return True
            End If
        End Function

        ''' <summary>
        ''' Walks the list backwards so that RemoveAt of disposed forms does not skip entries. With
        ''' reUse, it takes a live window of type T whose caption matches; because the loop keeps
        ''' going, the match with the lowest index wins. Otherwise, or without reUse, it creates and
        ''' registers a new window.
        ''' </summary>
        Private Shared Function GetForm(Of T As {System.Windows.Forms.Form, New})(caption As String, reUse As Boolean) As T
            Dim form As T = Nothing
            For i As Integer = Forms.Count - 1 To 0 Step -1
                Dim f = Forms(i)
                If f Is Nothing OrElse f.IsDisposed Then
                    Forms.RemoveAt(i)
                ElseIf reUse AndAlso TypeOf f Is T Then
                    ' HTML windows also match on SourceCaption, which the string overload of
                    ' ShowForm sets to the caption.
                    If f.Text = caption OrElse (TypeOf f Is FormHtml AndAlso DirectCast(f, FormHtml).SourceCaption = caption) Then
                        form = DirectCast(f, T)
                    End If
                End If
            Next
            If form Is Nothing Then
                form = Activator.CreateInstance(Of T)()
                form.Text = caption
                form.ShowInTaskbar = True
                Forms.Add(form)
            End If
            Return form
        End Function

        Private Shared Sub ShowForm(ByVal caption As String, ByVal status As String, ByVal data As DataTable, ByVal reUse As Boolean, ByVal isOnTop As Boolean, transpose As FormGrid.ShowDataMode)
            Dim form = GetForm(Of Galtario.Core.FormGrid)(caption, reUse)
            ' TopMost is only ever switched on, so a reused window stays on top once any request
            ' asked for it.
            If isOnTop AndAlso Not form.TopMost Then
                form.TopMost = True
            End If
            form.StatusString = status
            form.TransposeMode = transpose
            ' Data is set after the status and transpose mode.
            form.Data = data
            If Not form.Visible Then
                form.Show()
            End If
        End Sub

        Private Shared Sub ShowForm(ByVal caption As String, ByVal status As String, ByVal data As String, ByVal reUse As Boolean, ByVal isOnTop As Boolean)
            Dim form = GetForm(Of Galtario.Core.FormHtml)(caption, reUse)
            If isOnTop AndAlso Not form.TopMost Then
                form.TopMost = True
            End If
            form.Text = caption
            form.SourceCaption = caption
            form.HtmlText = data
            If Not form.Visible Then
                form.Show()
            End If
        End Sub

        Private Shared Sub ShowForm(ByVal caption As String, ByVal status As String, ByVal data As Byte(), ByVal reUse As Boolean, ByVal isOnTop As Boolean)
            Dim form = GetForm(Of Forms.FormImage)(caption, reUse)
            If isOnTop AndAlso Not form.TopMost Then
                form.TopMost = True
            End If
            form.LoadPicture(caption, data)
            If Not form.Visible Then
                form.Show()
            End If
        End Sub

#Region "IDisposable Support"
        Private disposedValue As Boolean ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' Closes every window in the shared list, including windows opened through other
            ' instances.
            If Not Me.disposedValue Then
                If disposing Then
                    If Me.Worker IsNot Nothing Then
                        Me.Worker.Dispose()
                    End If
                    If Me.Context IsNot Nothing Then
                        Me.Context.Dispose()
                    End If

                    ' Iterates backwards over the shared list while closing each form.
                    For i As Integer = Forms.Count - 1 To 0 Step -1
                        If Not Forms(i) Is Nothing AndAlso Not Forms(i).IsDisposed Then
                            Forms(i).Close()
                            Forms(i).Dispose()
                        End If
                    Next
                    Forms.Clear()

                End If

            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class
End Namespace
