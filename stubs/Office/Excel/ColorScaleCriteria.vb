' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the ColorScaleCriteria object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class ColorScaleCriteria
        Inherits ItemList

        Default Public ReadOnly Property _Default(Index As Object) As ColorScaleCriterion
            Get
                Return ItemAt(Index)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Public ReadOnly Property Item(Index As Object) As ColorScaleCriterion
            Get
                Return ItemAt(Index)
            End Get
        End Property
    End Class

End Namespace
