' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the FormatConditions object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class FormatConditions
        Implements IEnumerable

        Public Function Add([Type] As XlFormatConditionType, Optional [Operator] As Object = Nothing, Optional Formula1 As Object = Nothing, Optional Formula2 As Object = Nothing, Optional [String] As Object = Nothing, Optional TextOperator As Object = Nothing, Optional DateOperator As Object = Nothing, Optional ScopeType As Object = Nothing) As Object
            Return Nothing
        End Function

        Public Function AddAboveAverage() As Object
            Return Nothing
        End Function

        Public Function AddColorScale(ColorScaleType As Integer) As Object
            Return Nothing
        End Function

        Public Function AddDatabar() As Object
            Return Nothing
        End Function

        Public Function AddIconSetCondition() As Object
            Return Nothing
        End Function

        Public Function AddTop10() As Object
            Return Nothing
        End Function

        Public Function AddUniqueValues() As Object
            Return Nothing
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Public Sub Delete()
        End Sub

        Public Function Item(Index As Object) As Object
            Return Nothing
        End Function

        Friend ReadOnly Items As New List(Of Object)

        Friend Function ItemAt(index As Object) As Object
            Return FindItem(Items, index)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator()
        End Function
    End Class

End Namespace
