' Stand-in for Office's shared interop assembly (Microsoft.Office.Core): the CommandBarControl object, with the members the add-in calls.

Namespace Microsoft.Office.Core

    Public Class CommandBarControl

        Public Property BeginGroup As Boolean

        Public Property Caption As String

        Public Sub Delete(Optional Temporary As Object = Nothing)
        End Sub

        Public Property Enabled As Boolean

        Public Sub Execute()
        End Sub

        Public Property Id As Integer

        Public Property Tag As String

        Public Property Visible As Boolean

        Public Property ListCount As Integer

        Public ReadOnly Property List(Index As Integer) As String
            Get
                Return Nothing
            End Get
        End Property

    End Class

End Namespace
