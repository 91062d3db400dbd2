' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the Shapes object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class Shapes
        Implements IEnumerable

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Public Function Item(Index As Object) As Shape
            Return CType(ItemAt(Index), Shape)
        End Function

        Friend ReadOnly Items As New List(Of Object)

        Friend Function ItemAt(index As Object) As Object
            Return FindItem(Items, index)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator()
        End Function
    End Class

End Namespace
