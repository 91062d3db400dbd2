' Stand-in for Office's shared interop assembly (Microsoft.Office.Core): the COMAddIns object, with the members the add-in calls.

Namespace Microsoft.Office.Core

    Public Class COMAddIns
        Implements IEnumerable

        Default Public ReadOnly Property _Default(Index As Object) As Global.Microsoft.Office.Core.COMAddIn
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
