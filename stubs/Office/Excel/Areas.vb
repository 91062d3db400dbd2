' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the Areas object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>The areas of a range, each as a Range.</summary>
    Public Class Areas
        Inherits ItemList

        Default Public ReadOnly Property Item(Index As Integer) As Range
            Get
                Return CType(ItemAt(Index), Range)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property
    End Class

End Namespace
