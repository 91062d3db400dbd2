Namespace Galtario.Core
''' <summary>
''' A text box that undoes the user's changes step by step, not just the last one. A text set by
''' code is no step.
''' </summary>
Friend Class TextBoxEx
    Inherits TextBox

    Private ReadOnly _UndoSteps As New Stack(Of String)
    Private _LastText As String = String.Empty
    Private _SettingText As Boolean

    Public Overrides Property Text As String
        Get
            Return MyBase.Text
        End Get
        Set(value As String)
            _SettingText = True
            Try
                MyBase.Text = value
            Finally
                _SettingText = False
            End Try
            _LastText = MyBase.Text
        End Set
    End Property

    ''' <summary>True when a change can be undone.</summary>
    Friend ReadOnly Property CanUndo2 As Boolean
        Get
            Return _UndoSteps.Count > 0
        End Get
    End Property

    ''' <summary>Undoes the last change.</summary>
    Friend Sub Undo2()
        If _UndoSteps.Count = 0 Then Return
        Text = _UndoSteps.Pop()
        SelectionStart = TextLength
    End Sub

    ''' <summary>Forgets the changes made so far.</summary>
    Friend Sub ClearUndo2()
        _UndoSteps.Clear()
        _LastText = MyBase.Text
    End Sub

    Protected Overrides Sub OnTextChanged(e As EventArgs)
        If Not _SettingText AndAlso MyBase.Text <> _LastText Then
            _UndoSteps.Push(_LastText)
            _LastText = MyBase.Text
        End If
        MyBase.OnTextChanged(e)
    End Sub

End Class
End Namespace
