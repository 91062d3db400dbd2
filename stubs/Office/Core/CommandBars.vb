' Stand-in for Office's shared interop assembly (Microsoft.Office.Core): the CommandBars object, with the members the add-in calls.

Namespace Microsoft.Office.Core

    Public MustInherit Class _CommandBars
        Implements IEnumerable

        Public Function FindControl(Optional [Type] As Object = Nothing, Optional Id As Object = Nothing, Optional Tag As Object = Nothing, Optional Visible As Object = Nothing) As Global.Microsoft.Office.Core.CommandBarControl
            Return Nothing
        End Function

        Default Public ReadOnly Property Item(Index As Object) As Global.Microsoft.Office.Core.CommandBar
            Get
                Return ItemAt(Index)
            End Get
        End Property

        Friend ReadOnly Items As New List(Of Object)

        Friend Function ItemAt(index As Object) As Object
            Return FindItem(Items, index)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator()
        End Function
    End Class

    Public Class CommandBars
        Inherits _CommandBars
    End Class

End Namespace
