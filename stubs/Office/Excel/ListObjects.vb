' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the ListObjects object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class ListObjects
        Implements IEnumerable

        Default Public ReadOnly Property _Default(Index As Object) As ListObject
            Get
                Return ItemAt(Index)
            End Get
        End Property

        Public Function Add(Optional SourceType As XlListObjectSourceType = Nothing, Optional Source As Object = Nothing, Optional LinkSource As Object = Nothing, Optional XlListObjectHasHeaders As XlYesNoGuess = Nothing, Optional Destination As Object = Nothing) As ListObject
            Return Nothing
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Public ReadOnly Property Item(Index As Object) As ListObject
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
