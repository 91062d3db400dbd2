' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the ColorScaleCriteria object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class ColorScaleCriteria
        Implements IEnumerable

        Default Public ReadOnly Property _Default(Index As Object) As ColorScaleCriterion
            Get
                Return ItemAt(Index)
            End Get
        End Property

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
