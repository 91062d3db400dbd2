' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the PivotField object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>A field of a pivot table; its orientation puts it among the row, column, page or data fields.</summary>
    Public Class PivotField
        Friend _Table As PivotTable
        Private _Items As PivotItems
        ''' <summary>The order in which the field came to its area; Position counts by it.</summary>
        Friend _Order As Integer
        Private _Orientation As XlPivotFieldOrientation = XlPivotFieldOrientation.xlHidden
        Private _Caption As String

        ''' <summary>True while no item is hidden.</summary>
        Public ReadOnly Property AllItemsVisible As Boolean
            Get
                Return CType(PivotItems(), PivotItems).Items.Cast(Of PivotItem).All(Function(i) i.Visible)
            End Get
        End Property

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

        ''' <summary>The field's name unless a caption is set.</summary>
        Public Property Caption As String
            Get
                Return If(_Caption, Name)
            End Get
            Set(value As String)
                _Caption = value
            End Set
        End Property

        ''' <summary>Shows every item again.</summary>
        Public Sub ClearAllFilters()
            For Each item As PivotItem In CType(PivotItems(), PivotItems).Items
                item._Visible = True
            Next
            _Table?.Relayout()
        End Sub

        Public Property CubeField As CubeField

        ''' <summary>A page field's one shown item, or the item "(All)" while all are shown; set by item or name.</summary>
        Public Property CurrentPage As Object
            Get
                If AllItemsVisible Then Return New PivotItem With {.Name = "(All)", .Caption = "(All)", .Value = "(All)", .SourceName = "(All)", .SourceNameStandard = "(All)", .Parent = Me}
                Return VisibleItems(1)
            End Get
            Set(value As Object)
                Dim name As String = If(TypeOf value Is PivotItem, CType(value, PivotItem).Name, CStr(value))
                For Each item As PivotItem In CType(PivotItems(), PivotItems).Items
                    item._Visible = name = "(All)" OrElse item.Name = name
                Next
                _Table?.Relayout()
            End Set
        End Property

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

        ''' <summary>The field's area: placing it puts it last there, and the table is laid out again; a data
        ''' field taken out loses its caption.</summary>
        Public Property Orientation As XlPivotFieldOrientation
            Get
                Return _Orientation
            End Get
            Set(value As XlPivotFieldOrientation)
                If value = _Orientation Then Return
                If _Orientation = XlPivotFieldOrientation.xlDataField Then _Caption = Nothing
                _Orientation = value
                If _Table Is Nothing Then Return
                _Order = _Table._Fields.Items.Cast(Of PivotField).Max(Function(f) f._Order) + 1
                _Table.Relayout()
            End Set
        End Property

        Public Function PivotItems(Optional Index As Object = Nothing) As Object
            If _Items Is Nothing Then _Items = New PivotItems With {._Field = Me}
            If IsMissing(Index) Then Return _Items
            Return _Items.Item(Index)
        End Function

        ''' <summary>The field's place in its area, from 1 (Nothing while hidden); setting it moves the others
        ''' along, and the table is laid out again.</summary>
        Public Property Position As Object
            Get
                If _Table Is Nothing OrElse _Orientation = XlPivotFieldOrientation.xlHidden Then Return Nothing
                Return Area().IndexOf(Me) + 1
            End Get
            Set(value As Object)
                Dim fields As List(Of PivotField) = Area()
                fields.Remove(Me)
                fields.Insert(Math.Min(CInt(value), fields.Count + 1) - 1, Me)
                For i As Integer = 0 To fields.Count - 1
                    fields(i)._Order = i + 1
                Next
                _Table.Relayout()
            End Set
        End Property

        ''' <summary>The fields of this field's area, by position.</summary>
        Private Function Area() As List(Of PivotField)
            Return _Table._Fields.Items.Cast(Of PivotField).Where(Function(f) f._Orientation = _Orientation).OrderBy(Function(f) f._Order).ToList()
        End Function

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
