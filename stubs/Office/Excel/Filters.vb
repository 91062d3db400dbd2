' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the Filters object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class Filters
        Inherits ItemList

        Default Public ReadOnly Property _Default(Index As Integer) As Filter
            Get
                Return ItemAt(Index)
            End Get
        End Property
    End Class

End Namespace
