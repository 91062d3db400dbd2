' Stand-in for Office's shared interop assembly (Microsoft.Office.Core): the CommandBarControl object, with the members the add-in calls.

Namespace Microsoft.Office.Core

    ''' <summary>A control of a command bar. Built-in ones (Undo 128, Clear Contents 3125 and 873, and the table menu's Copy, Paste and row items) run their
    ''' command on Execute; Undo lists the undo steps, newest first.</summary>
    Public Class CommandBarControl
        Friend _Parent As CommandBarControls
        Friend _Action As Action
        Friend _List As Func(Of IList(Of String))

        Public Property BeginGroup As Boolean

        Public Property Caption As String

        Public Sub Delete(Optional Temporary As Object = Nothing)
            _Parent?.Items.Remove(Me)
        End Sub

        Public Property Enabled As Boolean = True

        Public Overridable Sub Execute()
            _Action?.Invoke()
        End Sub

        Public Property Id As Integer = 1

        Public Property Tag As String = ""

        Public Property Visible As Boolean = True

        Public Property ListCount As Integer
            Get
                Return If(_List Is Nothing, 0, _List().Count)
            End Get
            Set(value As Integer)
            End Set
        End Property

        Public ReadOnly Property List(Index As Integer) As String
            Get
                Return _List()(Index - 1)
            End Get
        End Property
    End Class

End Namespace
