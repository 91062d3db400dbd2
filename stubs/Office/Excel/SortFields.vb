' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the SortFields object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class SortFields
        Inherits ItemList

        ''' <summary>
        ''' CustomOrder is ignored in this stub; Excel uses it to order the key's values.
        ''' </summary>
        Public Function Add(Key As Range, Optional SortOn As Object = Nothing, Optional Order As Object = Nothing, Optional CustomOrder As Object = Nothing, Optional DataOption As Object = Nothing) As SortField
            Dim result As New SortField With {.Key = Key, .Order = If(IsMissing(Order), XlSortOrder.xlAscending, CType(Order, XlSortOrder))}
            If Not IsMissing(SortOn) Then result.SortOn = CType(SortOn, XlSortOn)
            If Not IsMissing(DataOption) Then result.DataOption = CType(DataOption, XlSortDataOption)
            Items.Add(result)
            Return result
        End Function

        Public Sub Clear()
            Items.Clear()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property
    End Class

End Namespace
