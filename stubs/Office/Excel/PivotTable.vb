' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the PivotTable object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class PivotTable

        Public Function AddDataField(Field As Object, Optional Caption As Object = Nothing, Optional [Function] As Object = Nothing) As PivotField
            Return Nothing
        End Function

        Public Property Application As Application

        Public Property CacheIndex As Integer

        Public ReadOnly Property ColumnFields(Optional Index As Object = Nothing) As Object
            Get
                Return Nothing
            End Get
        End Property

        Public Property CubeFields As CubeFields

        Public Property DataBodyRange As Range

        Public ReadOnly Property DataFields(Optional Index As Object = Nothing) As Object
            Get
                Return Nothing
            End Get
        End Property

        Public Property DataPivotField As PivotField

        Public Property EnableDataValueEditing As Boolean

        Public ReadOnly Property HiddenFields(Optional Index As Object = Nothing) As Object
            Get
                Return Nothing
            End Get
        End Property

        Public Property LayoutRowDefault As XlLayoutRowType

        Public Property ManualUpdate As Boolean

        Public Property Name As String

        Public ReadOnly Property PageFields(Optional Index As Object = Nothing) As Object
            Get
                Return Nothing
            End Get
        End Property

        Public Property Parent As Object

        Public Function PivotCache() As PivotCache
            Return Nothing
        End Function

        Public Property PivotColumnAxis As PivotAxis

        Public Function PivotFields(Optional Index As Object = Nothing) As Object
            Return Nothing
        End Function

        Public Property PivotRowAxis As PivotAxis

        Public Function RefreshTable() As Boolean
            Return Nothing
        End Function

        Public Sub RowAxisLayout(RowLayout As XlLayoutRowType)
        End Sub

        Public ReadOnly Property RowFields(Optional Index As Object = Nothing) As Object
            Get
                Return Nothing
            End Get
        End Property

        Public Property TableRange1 As Range

        Public Property TableRange2 As Range

        Public Property TableStyle2 As Object

        Public ReadOnly Property VisibleFields(Optional Index As Object = Nothing) As Object
            Get
                Return Nothing
            End Get
        End Property

    End Class

End Namespace
