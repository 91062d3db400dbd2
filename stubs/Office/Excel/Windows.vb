' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the Windows object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class Windows
        Inherits ItemList

        Default Public ReadOnly Property _Default(Index As Object) As Window
            Get
                Return ItemAt(Index)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Public ReadOnly Property Item(Index As Object) As Window
            Get
                Return ItemAt(Index)
            End Get
        End Property
    End Class

End Namespace
