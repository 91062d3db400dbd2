' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the Shapes object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class Shapes
        Inherits ItemList

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Public Function Item(Index As Object) As Shape
            Return CType(ItemAt(Index), Shape)
        End Function
    End Class

End Namespace
