' Stand-in for VSTO's Microsoft.Office.Tools: the CustomTaskPane object, with the members the add-in calls.

Namespace Microsoft.Office.Tools

    ''' <summary>A task pane: while it is visible its Control shows in a window of its own, titled with the pane's
    ''' Title and sized as the pane, where Excel docks it; closing that window closes the pane.</summary>
    Public Class CustomTaskPane

        Private _Visible As Boolean
        Private _DockPosition As Global.Microsoft.Office.Core.MsoCTPDockPosition = Global.Microsoft.Office.Core.MsoCTPDockPosition.msoCTPDockPositionRight
        Private _Width As Integer
        Private _Height As Integer
        Private _Window As System.Windows.Forms.Form

        Public Event VisibleChanged As EventHandler

        Public Event DockPositionChanged As EventHandler

        Public Property Control As System.Windows.Forms.UserControl

        ''' <summary>Setting another value raises DockPositionChanged, as moving a pane does.</summary>
        Public Property DockPosition As Global.Microsoft.Office.Core.MsoCTPDockPosition
            Get
                Return _DockPosition
            End Get
            Set(value As Global.Microsoft.Office.Core.MsoCTPDockPosition)
                If _DockPosition = value Then Exit Property
                _DockPosition = value
                RaiseEvent DockPositionChanged(Me, EventArgs.Empty)
            End Set
        End Property

        ''' <summary>The hosted control takes the pane's height, as it does in a pane.</summary>
        Public Property Height As Integer
            Get
                Return _Height
            End Get
            Set(value As Integer)
                _Height = value
                If Control IsNot Nothing Then Control.Height = value
                If _Window IsNot Nothing Then _Window.ClientSize = New System.Drawing.Size(_Width, _Height)
            End Set
        End Property

        Public Property Title As String

        ''' <summary>Setting another value shows or hides the pane's window and raises VisibleChanged, as closing a pane does.</summary>
        Public Property Visible As Boolean
            Get
                Return _Visible
            End Get
            Set(value As Boolean)
                If _Visible = value Then Exit Property
                _Visible = value
                If _Window IsNot Nothing Then _Window.Visible = _Visible
                RaiseEvent VisibleChanged(Me, EventArgs.Empty)
            End Set
        End Property

        ''' <summary>The hosted control takes the pane's width, as it does in a pane.</summary>
        Public Property Width As Integer
            Get
                Return _Width
            End Get
            Set(value As Integer)
                _Width = value
                If Control IsNot Nothing Then Control.Width = value
                If _Window IsNot Nothing Then _Window.ClientSize = New System.Drawing.Size(_Width, _Height)
            End Set
        End Property

        ''' <summary>Puts the control in the pane's window when the pane is added, as Excel hosts it at once.</summary>
        Friend Sub CreateWindow()
            _Window = New System.Windows.Forms.Form With {.Text = Title, .ClientSize = New System.Drawing.Size(_Width, _Height), .ShowInTaskbar = False}
            Control.Dock = System.Windows.Forms.DockStyle.Fill
            _Window.Controls.Add(Control)
            ' Mono makes the handle of a control shown later (a grid rebinds then) only in a window shown once.
            _Window.Show()
            _Window.Hide()
            AddHandler _Window.FormClosing, Sub(sender As Object, e As System.Windows.Forms.FormClosingEventArgs)
                                                e.Cancel = e.CloseReason = System.Windows.Forms.CloseReason.UserClosing
                                                If e.Cancel Then Visible = False
                                            End Sub
        End Sub

        ''' <summary>Closes the pane's window when the pane is removed or the add-in shuts down, and disposes it with
        ''' the control, as the VSTO runtime disposes a pane and its control.</summary>
        Friend Sub CloseWindow()
            If _Window Is Nothing Then Return
            _Window.Dispose()
            _Window = Nothing
        End Sub

    End Class

End Namespace
