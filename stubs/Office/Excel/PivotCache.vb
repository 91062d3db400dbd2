' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the PivotCache object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class PivotCache

        Public Property CommandText As Object

        Public Property CommandType As XlCmdType

        Public Property Connection As Object

        Public Function CreatePivotTable(TableDestination As Object, Optional TableName As Object = Nothing, Optional ReadData As Object = Nothing, Optional DefaultVersion As Object = Nothing) As PivotTable
            Return Nothing
        End Function

        Public Property Index As Integer

        Public Property OLAP As Boolean

        Public Property QueryType As XlQueryType

        Public Property Recordset As Object

        Public Sub Refresh()
        End Sub

        Public Property SourceData As Object

        Public Property SourceType As XlPivotTableSourceType

    End Class

End Namespace
