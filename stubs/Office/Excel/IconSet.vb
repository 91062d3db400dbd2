' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the IconSet object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class IconSet

        Public Property ID As XlIconSet

        Default Public ReadOnly Property Item(Index As Object) As Icon
            Get
                Return Nothing
            End Get
        End Property

    End Class

End Namespace
