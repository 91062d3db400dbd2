' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the PivotItemList object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class PivotItemList
        Inherits ItemList

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property
    End Class

End Namespace
