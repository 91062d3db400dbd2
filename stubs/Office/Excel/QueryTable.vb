' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the QueryTable object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class QueryTable

        Public Event BeforeRefresh As RefreshEvents_BeforeRefreshEventHandler
        Public Event AfterRefresh As RefreshEvents_AfterRefreshEventHandler

        Public Property AdjustColumnWidth As Boolean

        Public Property CommandText As Object

        Public Property CommandType As XlCmdType

        Public Property Connection As Object

        Public Property PreserveColumnInfo As Boolean

        Public Property PreserveFormatting As Boolean

        Public Property QueryType As XlQueryType

        Public Function Refresh(Optional BackgroundQuery As Object = Nothing) As Boolean
            Return Nothing
        End Function

        Public Property RowNumbers As Boolean

        Public Property SavePassword As Boolean

    End Class

End Namespace
