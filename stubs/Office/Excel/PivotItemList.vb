' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the PivotItemList object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class PivotItemList
        Implements IEnumerable

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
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
