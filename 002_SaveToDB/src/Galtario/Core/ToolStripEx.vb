Namespace Galtario.Core
''' <summary>
''' A tool strip that can act on the first click into an inactive window, and that passes Tab
''' and Shift+Tab on to the controls beside it.
''' </summary>
Friend Class ToolStripEx
    Inherits ToolStrip

    Private Const WM_MOUSEACTIVATE As Integer = &H21
    Private Const MA_ACTIVATE As Integer = 1
    Private Const MA_ACTIVATEANDEAT As Integer = 2

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>When True, a click into the inactive window also clicks the item under the mouse.</summary>
    Friend Property ClickThrough As Boolean

    ''' <summary>The control that Tab on the last item of the strip moves to.</summary>
    Friend Property NextTabControl As Control

    ''' <summary>The control that Shift+Tab on the first item of the strip moves to.</summary>
    Friend Property PrevTabControl As Control

    Protected Overrides Sub WndProc(ByRef m As Message)
        MyBase.WndProc(m)
        If ClickThrough AndAlso m.Msg = WM_MOUSEACTIVATE AndAlso m.Result = New IntPtr(MA_ACTIVATEANDEAT) Then
            m.Result = New IntPtr(MA_ACTIVATE)
        End If
    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Dim hosts = Items.OfType(Of ToolStripControlHost)().Where(Function(item) item.Available AndAlso item.Enabled).ToList()
        If hosts.Count > 0 Then
            If keyData = Keys.Tab AndAlso NextTabControl IsNot Nothing AndAlso hosts(hosts.Count - 1).Focused Then
                Return NextTabControl.Focus()
            ElseIf keyData = (Keys.Tab Or Keys.Shift) AndAlso PrevTabControl IsNot Nothing AndAlso hosts(0).Focused Then
                Return PrevTabControl.Focus()
            End If
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

End Class
End Namespace
