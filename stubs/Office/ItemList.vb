' Stand-in for the interop assemblies' collection objects: the items of a collection, found by a
' 1-based index or by name, and enumerated as Excel's and Office's collections are.

Public MustInherit Class ItemList
    Implements IEnumerable

    Friend ReadOnly Items As New List(Of Object)

    Friend Function ItemAt(index As Object) As Object
        Return FindItem(Items, index)
    End Function

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return Items.GetEnumerator()
    End Function

End Class
