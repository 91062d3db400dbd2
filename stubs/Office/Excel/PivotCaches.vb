' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the PivotCaches object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class PivotCaches
        Implements IEnumerable

        Public Function Create(SourceType As XlPivotTableSourceType, Optional SourceData As Object = Nothing, Optional Version As Object = Nothing) As PivotCache
            Return Nothing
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
