' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the IconSets object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class IconSets
        Implements IEnumerable

        Default Public ReadOnly Property _Default(Index As Object) As Object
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
