' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the PivotCaches object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class PivotCaches
        Inherits ItemList

        Friend _Workbook As Workbook

        ''' <summary>
        ''' Version is ignored in this stub, unlike Excel, where it sets the cache's version.
        ''' </summary>
        Public Function Create(SourceType As XlPivotTableSourceType, Optional SourceData As Object = Nothing, Optional Version As Object = Nothing) As PivotCache
            Dim result As New PivotCache With {._Workbook = _Workbook, .SourceType = SourceType, .SourceData = SourceData}
            Items.Add(result)
            result.Index = Items.Count
            Return result
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Public Function Item(Index As Object) As PivotCache
            Return CType(ItemAt(Index), PivotCache)
        End Function
    End Class

End Namespace
