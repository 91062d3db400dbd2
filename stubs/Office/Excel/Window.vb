' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the Window object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class Window

        Public Function Activate() As Object
            Return Nothing
        End Function

        Public Property ActiveCell As Range

        Public Property ActiveSheet As Object

        Public Property Application As Application

        Public Property Caption As Object

        Public Function Close(Optional SaveChanges As Object = Nothing, Optional Filename As Object = Nothing, Optional RouteWorkbook As Object = Nothing) As Boolean
            Return Nothing
        End Function

        Public Property DisplayGridlines As Boolean

        Public Property DisplayHeadings As Boolean

        Public Property DisplayHorizontalScrollBar As Boolean

        Public Property DisplayVerticalScrollBar As Boolean

        Public Property DisplayWorkbookTabs As Boolean

        Public Property FreezePanes As Boolean

        Public Property Height As Double

        Public Property Left As Double

        Public Property Selection As Object

        Public Function SmallScroll(Optional Down As Object = Nothing, Optional Up As Object = Nothing, Optional ToRight As Object = Nothing, Optional ToLeft As Object = Nothing) As Object
            Return Nothing
        End Function

        Public Property Split As Boolean

        Public Property SplitColumn As Integer

        Public Property SplitRow As Integer

        Public Property Top As Double

        Public Property Visible As Boolean

        Public Property VisibleRange As Range

        Public Property Width As Double

        Public Property WindowNumber As Integer

        Public Property WindowState As XlWindowState

    End Class

End Namespace
