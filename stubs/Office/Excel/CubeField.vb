' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the CubeField object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class CubeField

        Public Property AllItemsVisible As Boolean

        Public Property Caption As String

        Public Property CurrentPageName As String

        Public Property EnableMultiplePageItems As Boolean

        Public Property IncludeNewItemsInFilter As Boolean

        Public Property Name As String

        Public Property Orientation As XlPivotFieldOrientation

        Public Property PivotFields As PivotFields

        Public Property Position As Integer

    End Class

End Namespace
