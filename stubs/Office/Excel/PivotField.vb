' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the PivotField object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>A field of a pivot table; its orientation puts it among the row, column, page or data fields.</summary>
    Public Class PivotField
        Friend _Table As PivotTable
        Private _Items As PivotItems

        Public Property AllItemsVisible As Boolean

        Public Property Application As Application
            Get
                Return _Table?._Sheet.Application
            End Get
            Set(value As Application)
            End Set
        End Property

        Public Sub AutoSort(Order As Integer, Field As String)
        End Sub

        Public Sub AutoSortEx(Order As Integer, Field As String, Optional PivotLine As Object = Nothing, Optional CustomSubtotal As Object = Nothing)
        End Sub

        Public Property BaseField As Object

        Public Property BaseItem As Object

        Public Property Calculation As XlPivotFieldCalculation = XlPivotFieldCalculation.xlNoAdditionalCalculation

        Public Property Caption As String

        Public Sub ClearAllFilters()
        End Sub

        Public Property CubeField As CubeField

        Public Property CurrentPage As Object

        Public Property CurrentPageName As String

        Public Property DataRange As Range

        Public Property EnableMultiplePageItems As Boolean

        Public Property [Function] As XlConsolidationFunction

        Public Property HiddenItemsList As Object

        Public Property IncludeNewItemsInFilter As Boolean

        Public Property IsCalculated As Boolean

        Public Property LabelRange As Range

        Public Property MemoryUsed As Integer

        Public Property Name As String

        Public Property NumberFormat As String

        Public Property Orientation As XlPivotFieldOrientation = XlPivotFieldOrientation.xlHidden

        Public Function PivotItems(Optional Index As Object = Nothing) As Object
            If _Items Is Nothing Then _Items = New PivotItems With {._Field = Me}
            If IsMissing(Index) Then Return _Items
            Return _Items.Item(Index)
        End Function

        Public Property Position As Object

        Public Property SourceName As String

        Public ReadOnly Property VisibleItems(Optional Index As Object = Nothing) As Object
            Get
                Dim result As New PivotItems With {._Field = Me}
                result.Items.AddRange(CType(PivotItems(), PivotItems).Items.Where(Function(i) CType(i, PivotItem).Visible))
                If IsMissing(Index) Then Return result
                Return result.Item(Index)
            End Get
        End Property

        Public Property VisibleItemsList As Object

    End Class

End Namespace
