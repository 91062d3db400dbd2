' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the Sort object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class Sort

        Public Sub Apply()
        End Sub

        Public Property Header As XlYesNoGuess

        Public Property MatchCase As Boolean

        Public Property Orientation As XlSortOrientation

        Public Sub SetRange(Rng As Range)
        End Sub

        Public Property SortFields As SortFields

        Public Property SortMethod As XlSortMethod

    End Class

End Namespace
