Imports System.ComponentModel
Imports Galtario.WinAPI
Imports Galtario.Core.FormGrid
Imports Excel = Microsoft.Office.Interop.Excel

Namespace SaveToDB
Partial Public Class TaskPaneControl

    Private _Application As Excel.Application
    Private _DbWorkbook As DbWorkbook
    Private _CustomTaskPane As Microsoft.Office.Tools.CustomTaskPane
    ''' <summary>
    ''' Number of parts in TaskParts that are currently visible. Every method here that shows, hides
    ''' or removes a part adjusts it, so any new code that changes a part's Visible must adjust it
    ''' too.
    ''' </summary>
    Private _VisibleCount As Integer
    ''' <summary>
    ''' Parts keyed by TaskPartInfo.ID. Each part is also in Me.Controls, so taking a part out of
    ''' one must be matched in the other, as RemoveTaskPart and GetPartControl do.
    ''' </summary>
    Private TaskParts As New Dictionary(Of String, TaskPartBase)
    ''' <summary>
    ''' Created on first use by SetCellEditorText and then kept. While it exists,
    ''' Me_ClientSizeChanged saves the floating pane's placement instead of resizing parts.
    ''' </summary>
    Private CellEditor As TaskPartCellEditor
    Private ListEditor As TaskPartListEditor

    Friend Property Application As Excel.Application
        Get
            Application = _Application
        End Get
        Set (value As Excel.Application)
            _Application = value
        End Set
    End Property

    Friend Property DbWorkbook As DbWorkbook
        Get
            Return _DbWorkbook
        End Get
        Set(value As DbWorkbook)
            _DbWorkbook = value
        End Set
    End Property

    Friend Property CustomTaskPane As Microsoft.Office.Tools.CustomTaskPane
        Get
            Return _CustomTaskPane
        End Get
        Set(value As Microsoft.Office.Tools.CustomTaskPane)
            _CustomTaskPane = value
        End Set
    End Property

    Friend ReadOnly Property TaskPartCount As Integer
        Get
            Return TaskParts.Count
        End Get
    End Property

    Friend ReadOnly Property VisibleTaskPartCount As Integer
        Get
            Return _VisibleCount
        End Get
    End Property

    ''' <summary>
    ''' Returns the part stored under info.ID if its type is exactly t. Otherwise the existing part
    ''' is disposed, lowering the visible count if it was shown, and a fresh hidden part of type t
    ''' is created, stored under the ID and added to Controls. Example: an ID that held a
    ''' TaskPartImage and is now asked for a TaskPartTable gets a new table part. Docking is then
    ''' recalculated as if the returned part were visible.
    ''' </summary>
    Private Function GetPartControl(info As TaskPartInfo, t As Type) As TaskPartBase

        Dim part As TaskPartBase = Nothing

        ' determine if part holds the correct type of control
        If TaskParts.TryGetValue(info.ID, part) Then
            ' Compares exact types, so a derived type counts as a mismatch and is replaced.
            If Not Object.Equals(part.GetType, t) Then
                If part IsNot Nothing Then
                    If part.Visible Then _VisibleCount -= 1
                    Me.Controls.Remove(part)
                    part.Dispose()
                End If
                part = Nothing
            End If
        End If

        ' if no part, create one add to controls collection and dictionary
        If part Is Nothing Then

            part = DirectCast(Activator.CreateInstance(t), TaskPartBase)
            part.Info = info
            ' New parts start hidden so that callers decide when to show them through
            ' SetPartVisible, which keeps _VisibleCount correct.
            part.Visible = False
            TaskParts(info.ID) = part
            Me.Controls.Add(part)
        End If

        ' set dock style the same as control
        ResetDock(part)
        Return part

    End Function

    ''' <summary>
    ''' Brings the part to the top of the z-order and shows it. The count rises only when the part
    ''' goes from hidden to shown, so repeated calls don't inflate _VisibleCount.
    ''' </summary>
    Private Sub SetPartVisible(part As TaskPartBase)

        part.BringToFront()
        If Not part.Visible Then
            part.Visible = True
            _VisibleCount += 1

        End If

    End Sub

    ''' <summary>
    ''' Called when the pane's dock position changes. Tables fill the width when the pane floats and
    ''' keep their column widths when docked, then all parts are re-docked.
    ''' </summary>
    Friend Sub ResetDockPosition(dockPosition As Microsoft.Office.Core.MsoCTPDockPosition)

        For Each part As TaskPartBase In TaskParts.Values
            If TypeOf part Is TaskPartTable Then
                Select Case dockPosition
                    Case Microsoft.Office.Core.MsoCTPDockPosition.msoCTPDockPositionFloating
                        DirectCast(part, TaskPartTable).Table.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
                    Case Else
                        DirectCast(part, TaskPartTable).Table.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
                End Select
            End If
        Next

        ResetDock(Nothing)

    End Sub

    Friend Sub ResetDock()

        ResetDock(Nothing)

    End Sub

    ''' <summary>
    ''' Sets dock styles for the visible parts, treating newPart as visible even while it is still
    ''' hidden so a new part is laid out before it is shown. A single part fills the pane, except an
    ''' image, which takes the stacking style so it keeps its preferred size. Two or more parts all
    ''' take the stacking style from GetControlDockStyle. Every part's info then records the pane's
    ''' dock position.
    ''' </summary>
    Private Sub ResetDock(newPart As TaskPartBase)

        Dim result As TaskPartBase = Nothing
        Dim count As Integer = 0
        For Each part As TaskPartBase In TaskParts.Values
            If part.Visible OrElse Object.ReferenceEquals(part, newPart) Then
                result = part
                count += 1
                ' Counting stops at two because the Select below only distinguishes none, one and
                ' many.
                If count > 1 Then Exit For
            End If
        Next

        Select Case count

            ' Dock styles are left as they are, but the dock position is still recorded below.
            Case 0 ' no parts visible

            Case 1  ' only 1 part visible so adjust last control to fill task pane

                If TypeOf result Is TaskPartImage Then
                    ' if image then set to pan dock
                    ResetPartDock(result, GetControlDockStyle(Me.CustomTaskPane))
                Else
                    ResetPartDock(result, DockStyle.Fill)
                End If

            Case Else

                ' Example: a pane docked on the right gives DockStyle.Top, so the parts stack from
                ' top to bottom.
                Dim style As DockStyle = GetControlDockStyle(Me.CustomTaskPane)
                For Each part As TaskPartBase In TaskParts.Values
                    If part.Visible OrElse Object.ReferenceEquals(part, newPart) Then
                        ResetPartDock(part, style)
                    End If
                Next

        End Select

        ' save new dock postition to info class
        Dim position As Microsoft.Office.Core.MsoCTPDockPosition = Me.CustomTaskPane.DockPosition
        ' Hidden parts record the position too, not only the visible ones.
        For Each part As TaskPartBase In TaskParts.Values
            part.Info.DockPosition = position
        Next

    End Sub

    ''' <summary>
    ''' Returns early when the style is unchanged so sizes set earlier are kept. After docking to an
    ''' edge, the part is stretched across the control's full width or height.
    ''' </summary>
    Private Sub ResetPartDock(part As TaskPartBase, style As DockStyle)

        If part.Dock = style Then Exit Sub

        part.Dock = style

        Select Case part.Dock
            Case DockStyle.Top, DockStyle.Bottom
                part.Width = Me.Width
            Case DockStyle.Left, DockStyle.Right
                part.Height = Me.Height
        End Select

    End Sub

    ''' <summary>
    ''' Side-docked and floating panes stack parts top to bottom, and top- or bottom-docked panes
    ''' stack them left to right. A position not listed leaves the default, DockStyle.None.
    ''' </summary>
    Private Shared Function GetControlDockStyle(pane As Microsoft.Office.Tools.CustomTaskPane) As DockStyle

        Dim constStyle As DockStyle

        Select Case pane.DockPosition
            Case Microsoft.Office.Core.MsoCTPDockPosition.msoCTPDockPositionLeft, Microsoft.Office.Core.MsoCTPDockPosition.msoCTPDockPositionRight
                constStyle = DockStyle.Top
            Case Microsoft.Office.Core.MsoCTPDockPosition.msoCTPDockPositionTop, Microsoft.Office.Core.MsoCTPDockPosition.msoCTPDockPositionBottom
                constStyle = DockStyle.Left
            Case Microsoft.Office.Core.MsoCTPDockPosition.msoCTPDockPositionFloating
                constStyle = DockStyle.Top
        End Select

        Return constStyle

    End Function

    ''' <summary>
    ''' Hides the part but keeps it in TaskParts and Controls so a later Add call can reuse it.
    ''' Unknown IDs are ignored.
    ''' </summary>
    Friend Sub CloseTaskPart(info As TaskPartInfo)

        Dim part As TaskPartBase = Nothing
        If TaskParts.TryGetValue(info.ID, part) Then
            If part.Visible Then
                part.Visible = False
                _VisibleCount -= 1
            End If
        End If

    End Sub

    ''' <summary>
    ''' Empties the part's content; its visibility and registration stay unchanged.
    ''' </summary>
    Friend Sub ClearTaskPart(info As TaskPartInfo)

        Dim part As TaskPartBase = Nothing
        If TaskParts.TryGetValue(info.ID, part) Then
            part.Clear()
        End If

    End Sub

    ''' <summary>
    ''' Hides the part, lowering the count, then removes it from the dictionary and Controls and
    ''' disposes it.
    ''' </summary>
    Friend Sub RemoveTaskPart(info As TaskPartInfo)

        Dim part As TaskPartBase = Nothing
        If TaskParts.TryGetValue(info.ID, part) Then
            If part.Visible Then
                part.Visible = False
                _VisibleCount -= 1
            End If
            TaskParts.Remove(info.ID)
            Me.Controls.Remove(part)
            part.Dispose()
        End If

    End Sub

    ''' <summary>
    ''' Re-keys the part so lookups by the new ID find it. The part's Info is not touched, and the
    ''' indexer replaces any entry already stored under newID.
    ''' </summary>
    Friend Sub ListObjectRename(newID As String, oldID As String)

        Dim part As TaskPartBase = Nothing
        If TaskParts.TryGetValue(oldID, part) Then
            TaskParts.Remove(oldID)
            TaskParts(newID) = part
        End If
        
    End Sub

    ''' <summary>
    ''' A null or empty URL leaves the pane untouched. Otherwise an image part is fetched or
    ''' created, loaded and shown.
    ''' </summary>
    Friend Sub AddPicture(info As TaskPartInfo, url As String)

        If Not String.IsNullOrEmpty(url) Then
            Dim part As TaskPartImage = DirectCast(GetPartControl(info, GetType(TaskPartImage)), TaskPartImage)
            part.LoadPicture(url)
            SetPartVisible(part)
        End If

    End Sub

    ''' <summary>
    ''' Works like the URL overload but loads from bytes. Nothing is ignored, while an empty array
    ''' is still passed on to LoadPicture.
    ''' </summary>
    Friend Sub AddPicture(info As TaskPartInfo, data As Byte())

        If data IsNot Nothing Then
            Dim part As TaskPartImage = DirectCast(GetPartControl(info, GetType(TaskPartImage)), TaskPartImage)
            part.LoadPicture(data)
            SetPartVisible(part)
        End If

    End Sub

    ''' <summary>
    ''' Has three paths. If info.Resized is set, widths were already set in this session, so only
    ''' transposed columns are restored. If info.Loaded is set, widths come from saved settings.
    ''' Otherwise the part is new, and the pane is grown to fit the table's preferred size before
    ''' the part is shown.
    ''' </summary>
    Friend Sub AddTable(info As TaskPartInfo, data As System.Data.DataTable, transpose As ShowDataMode)

        If data Is Nothing Then Exit Sub

        Dim part As TaskPartTable = DirectCast(GetPartControl(info, GetType(TaskPartTable)), TaskPartTable)

        ' A part being restored is shown before its data is bound. A new one is shown only after
        ' the pane has been resized.
        If info.Resized OrElse info.Loaded Then SetPartVisible(part)

        Dim dimensions As Drawing.Size

        part.TransposeMode = transpose
        part.Data = data
        ' The flag is set while data and widths are applied by code and cleared at the end, so any
        ' handling in the table that checks it is skipped during the update.
        part.IgnoreColumnWidthChanged = True
        If info.Resized Then
            ' info restored in same SaveToDB session so just restore transposed columns
            part.RestoreTransposedColumns()
        ElseIf info.Loaded Then
            ' Setting Resized sends the next call for this info down the first path.
            info.Resized = True
            part.RestoreColumns()
        Else

            ' new part so do initial autosize to taskpane size and adjust task pane if possible
            info.Resized = True
            dimensions = part.GetPreferredSize(Me.Size)
            ' The gap between the pane and this control stands for chrome and scrollbar space,
            ' with 10 and 28 as fallbacks when the control has no size yet. Example: a pane 300
            ' wide and a control 280 wide give 20, so a preferred width of 350 sets the pane width
            ' to 370.
            Dim horScrollbarWidth As Integer = If(Me.Size.Width = 0, 10, Me.CustomTaskPane.Width - Me.Size.Width)
            Dim verScrollbarHeight As Integer = If(Me.Size.Height = 0, 28, Me.CustomTaskPane.Height - Me.Size.Height)

            ' Grows only the dimensions that the dock position lets change: width for left or
            ' right, height for top or bottom, both when floating. The pane is never shrunk here.
            Select Case Me.CustomTaskPane.DockPosition
                Case Microsoft.Office.Core.MsoCTPDockPosition.msoCTPDockPositionLeft, Microsoft.Office.Core.MsoCTPDockPosition.msoCTPDockPositionRight
                    If dimensions.Width > Me.Size.Width Then CustomTaskPane.Width = dimensions.Width + horScrollbarWidth
                Case Microsoft.Office.Core.MsoCTPDockPosition.msoCTPDockPositionTop, Microsoft.Office.Core.MsoCTPDockPosition.msoCTPDockPositionBottom
                    If dimensions.Height > Me.Size.Height Then CustomTaskPane.Height = dimensions.Height + verScrollbarHeight
                Case Microsoft.Office.Core.MsoCTPDockPosition.msoCTPDockPositionFloating
                    If dimensions.Width > Me.Size.Width Then CustomTaskPane.Width = dimensions.Width + horScrollbarWidth
                    If dimensions.Height > Me.Size.Height Then CustomTaskPane.Height = dimensions.Height + verScrollbarHeight
            End Select

            SetPartVisible(part)

        End If

        part.IgnoreColumnWidthChanged = False

    End Sub

    ''' <summary>
    ''' The part is shown even when text is Nothing, which leaves the browser empty.
    ''' </summary>
    Friend Sub AddText(info As TaskPartInfo, text As String)

        Dim part As TaskPartHtml = DirectCast(GetPartControl(info, GetType(TaskPartHtml)), TaskPartHtml)
        part.HtmlText = text
        SetPartVisible(part)

    End Sub

    ''' <summary>
    ''' Saves the table's current column layout; other part types have nothing to save.
    ''' </summary>
    Friend Sub UpdateTaskPartInfo(info As TaskPartInfo)

        Dim part As TaskPartBase = Nothing
        If TaskParts.TryGetValue(info.ID, part) Then
            If TypeOf part Is TaskPartTable Then
                DirectCast(part, TaskPartTable).SaveColumns()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Creates one cell editor filling the pane on the first call; later calls only update its
    ''' text.
    ''' </summary>
    Friend Sub SetCellEditorText(text As String)

        If CellEditor Is Nothing Then
            CellEditor = New TaskPartCellEditor
            CellEditor.Application = Me.Application
            Me.Controls.Add(CellEditor)
            CellEditor.Dock = DockStyle.Fill
            CellEditor.BringToFront()
            CellEditor.Show()
        End If

        CellEditor.SetText(text)

    End Sub

    ''' <summary>
    ''' Creates the list editor on first use in the same way, then passes it the text, formula and
    ''' values.
    ''' </summary>
    Friend Sub SetListEditorItem(text As String, formula As String, values As BindingList(Of Object))

        If ListEditor Is Nothing Then
            ListEditor = New TaskPartListEditor
            ListEditor.Application = Me.Application
            Me.Controls.Add(ListEditor)
            ListEditor.Dock = DockStyle.Fill
            ListEditor.BringToFront()
            ListEditor.Show()
        End If

        ListEditor.SetItem(text, formula, values)

    End Sub

    ''' <summary>
    ''' While an editor exists and the pane floats, saves the pane's size and screen position to the
    ''' registry, with the list editor taking precedence, and returns without touching the parts.
    ''' Otherwise image parts docked Top or Left are resized to their preferred height or width, and
    ''' part sizes are saved.
    ''' </summary>
    Private Sub Me_ClientSizeChanged(sender As Object, e As System.EventArgs) Handles Me.ClientSizeChanged

        If Me.CellEditor IsNot Nothing OrElse Me.ListEditor IsNot Nothing Then

            If Me.CustomTaskPane.DockPosition = Microsoft.Office.Core.MsoCTPDockPosition.msoCTPDockPositionFloating Then

                If Me.ListEditor IsNot Nothing Then
                    AppReg.DbRegistry.ListEditorHeight = Me.CustomTaskPane.Height
                    AppReg.DbRegistry.ListEditorWidth = Me.CustomTaskPane.Width
                Else
                    AppReg.DbRegistry.CellEditorHeight = Me.CustomTaskPane.Height
                    AppReg.DbRegistry.CellEditorWidth = Me.CustomTaskPane.Width
                End If

                Dim rect As New NativeMethods.RECT
                ' Looks for a top-level window of class "MsoCommandBar" whose caption is the pane
                ' title. If none is found, the size is already saved but the position is not.
                Dim hwnd As IntPtr = NativeMethods.FindWindow("MsoCommandBar", Me.CustomTaskPane.Title)
                If hwnd = IntPtr.Zero Then Exit Sub
                If NativeMethods.GetWindowRect(hwnd, rect) Then
                    If Me.ListEditor IsNot Nothing Then
                        AppReg.DbRegistry.ListEditorTop = rect.Top
                        AppReg.DbRegistry.ListEditorLeft = rect.Left
                    Else
                        AppReg.DbRegistry.CellEditorTop = rect.Top
                        AppReg.DbRegistry.CellEditorLeft = rect.Left
                    End If
                End If
                Exit Sub
            End If
        End If

        ' This line is also reached when an editor exists but the pane is docked.
        If Me.CustomTaskPane Is Nothing OrElse Me.TaskParts.Count = 0 Then Exit Sub

        ' re-dock small images
        For Each part As TaskPartBase In TaskParts.Values
            If TypeOf part Is TaskPartImage Then
                Select Case part.Dock
                    Case DockStyle.Top
                        With part.GetPreferredSize(part.Size)
                            part.Height = .Height
                        End With
                    Case DockStyle.Left
                        With part.GetPreferredSize(part.Size)
                            part.Width = .Width
                        End With
                End Select
            End If
        Next

        ' re-save part location and size changes
        SavePartSizes()

    End Sub

    ''' <summary>
    ''' Counts calls to SavePartSizes; the first call never sets HasChanges, and only later calls
    ''' do.
    ''' </summary>
    Private SaveCount As Integer

    ''' <summary>
    ''' For a docked pane, stores the pane's width and height on every info. For a floating pane,
    ''' stores the window's screen position and the pane's size, plus each part's own size.
    ''' </summary>
    Private Sub SavePartSizes()

        SaveCount += 1
        If Me.CustomTaskPane.DockPosition <> Microsoft.Office.Core.MsoCTPDockPosition.msoCTPDockPositionFloating Then
            ' only save location for floating custom task pane
            ' but save task pane width/height for docked task pane
            For Each info As TaskPartInfo In TaskParts.Values.Select(Function(x) x.Info)
                If SaveCount > 1 Then info.HasChanges = True
                info.DockedWidth = Me.CustomTaskPane.Width
                info.DockedHeight = Me.CustomTaskPane.Height
            Next
            Exit Sub
        End If

        Dim rect As New NativeMethods.RECT

        Dim hwnd As IntPtr = NativeMethods.FindWindow("MsoCommandBar", Me.CustomTaskPane.Title)

        ' If the window isn't found or its rectangle can't be read, nothing is saved.
        If hwnd <> IntPtr.Zero AndAlso NativeMethods.GetWindowRect(hwnd, rect) Then

            For Each part As TaskPartBase In TaskParts.Values
                With part.Info
                    If SaveCount > 1 Then .HasChanges = True
                    .Top = rect.Top
                    .Left = rect.Left
                    .Width = Me.CustomTaskPane.Width
                    .Height = Me.CustomTaskPane.Height
                    .ControlWidth = part.Width
                    .ControlHeight = part.Height
                End With
            Next

        End If

    End Sub

    Private Sub TaskPaneControl_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged

    End Sub

End Class
End Namespace
