' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the Filters object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class Filters
        Implements IEnumerable

        Default Public ReadOnly Property _Default(Index As Integer) As Filter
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
