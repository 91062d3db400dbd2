' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the IconSets object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class IconSets
        Inherits ItemList

        Default Public ReadOnly Property _Default(Index As Object) As Object
            Get
                Return ItemAt(Index)
            End Get
        End Property
    End Class

End Namespace
