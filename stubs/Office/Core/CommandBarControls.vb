' Stand-in for Office's shared interop assembly (Microsoft.Office.Core): the CommandBarControls object, with the members the add-in calls.

Namespace Microsoft.Office.Core

    Public Class CommandBarControls
        Implements IEnumerable

        Public Function Add(Optional [Type] As Object = Nothing, Optional Id As Object = Nothing, Optional Parameter As Object = Nothing, Optional Before As Object = Nothing, Optional Temporary As Object = Nothing) As Global.Microsoft.Office.Core.CommandBarControl
            Return Nothing
        End Function

        Default Public ReadOnly Property Item(Index As Object) As Global.Microsoft.Office.Core.CommandBarControl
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

End Namespace
