' Stand-in for VSTO's Microsoft.Office.Tools: the CustomTaskPane object, with the members the add-in calls.

Namespace Microsoft.Office.Tools

    Public Class CustomTaskPane

        Private _Visible As Boolean
        Private _DockPosition As Global.Microsoft.Office.Core.MsoCTPDockPosition = Global.Microsoft.Office.Core.MsoCTPDockPosition.msoCTPDockPositionRight
        Private _Width As Integer
        Private _Height As Integer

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
            End Set
        End Property

        Public Property Title As String

        ''' <summary>Setting another value raises VisibleChanged, as closing a pane does.</summary>
        Public Property Visible As Boolean
            Get
                Return _Visible
            End Get
            Set(value As Boolean)
                If _Visible = value Then Exit Property
                _Visible = value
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
            End Set
        End Property

    End Class

End Namespace
