' Stand-in for VSTO's Microsoft.Office.Tools: the CustomTaskPane object, with the members the add-in calls.

Namespace Microsoft.Office.Tools

    Public Class CustomTaskPane

        Private _Visible As Boolean

        Public Event VisibleChanged As EventHandler

        Public Property Control As System.Windows.Forms.UserControl

        Public Property DockPosition As Global.Microsoft.Office.Core.MsoCTPDockPosition

        Public Property Height As Integer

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

        Public Property Width As Integer

    End Class

End Namespace
