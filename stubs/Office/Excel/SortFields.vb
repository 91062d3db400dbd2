' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the SortFields object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class SortFields
        Implements IEnumerable

        Public Function Add(Key As Range, Optional SortOn As Object = Nothing, Optional Order As Object = Nothing, Optional CustomOrder As Object = Nothing, Optional DataOption As Object = Nothing) As SortField
            Return Nothing
        End Function

        Public Sub Clear()
        End Sub

        Friend ReadOnly Items As New List(Of Object)

        Friend Function ItemAt(index As Object) As Object
            Return FindItem(Items, index)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator()
        End Function
    End Class

End Namespace
