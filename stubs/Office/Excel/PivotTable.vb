' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the PivotTable object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>A pivot table placed on a sheet: its cache, its fields by orientation, and what is set.</summary>
    Public Class PivotTable
        Friend _Sheet As Worksheet
        Friend ReadOnly _Fields As New PivotFields

        ''' <summary>The fields of one orientation (all but hidden ones for VisibleFields), or one of them.</summary>
        Private Function Fields(index As Object, keep As Func(Of PivotField, Boolean)) As Object
            Dim result As New PivotFields
            result.Items.AddRange(_Fields.Items.Where(Function(f) keep(CType(f, PivotField))))
            If IsMissing(index) Then Return result
            Return result.Item(index)
        End Function

        Public Function AddDataField(Field As Object, Optional Caption As Object = Nothing, Optional [Function] As Object = Nothing) As PivotField
            Dim result As PivotField = CType(Field, PivotField)
            result.Orientation = XlPivotFieldOrientation.xlDataField
            If Not IsMissing(Caption) Then result.Caption = CStr(Caption)
            If Not IsMissing([Function]) Then result.Function = CType([Function], XlConsolidationFunction)
            Return result
        End Function

        Public Property Application As Application
            Get
                Return _Sheet.Application
            End Get
            Set(value As Application)
            End Set
        End Property

        Public Property CacheIndex As Integer

        Public ReadOnly Property ColumnFields(Optional Index As Object = Nothing) As Object
            Get
                Return Fields(Index, Function(f) f.Orientation = XlPivotFieldOrientation.xlColumnField)
            End Get
        End Property

        Public Property CubeFields As New CubeFields

        Public Property DataBodyRange As Range

        Public ReadOnly Property DataFields(Optional Index As Object = Nothing) As Object
            Get
                Return Fields(Index, Function(f) f.Orientation = XlPivotFieldOrientation.xlDataField)
            End Get
        End Property

        Public Property DataPivotField As PivotField

        Public Property EnableDataValueEditing As Boolean

        Public ReadOnly Property HiddenFields(Optional Index As Object = Nothing) As Object
            Get
                Return Fields(Index, Function(f) f.Orientation = XlPivotFieldOrientation.xlHidden)
            End Get
        End Property

        Public Property LayoutRowDefault As XlLayoutRowType

        Public Property ManualUpdate As Boolean

        Public Property Name As String

        Public ReadOnly Property PageFields(Optional Index As Object = Nothing) As Object
            Get
                Return Fields(Index, Function(f) f.Orientation = XlPivotFieldOrientation.xlPageField)
            End Get
        End Property

        Public Property Parent As Object
            Get
                Return _Sheet
            End Get
            Set(value As Object)
            End Set
        End Property

        Public Function PivotCache() As PivotCache
            Return CType(_Sheet.Workbook._PivotCaches.Items(CacheIndex - 1), PivotCache)
        End Function

        Public Property PivotColumnAxis As New PivotAxis With {.PivotLines = New PivotLines}

        Public Function PivotFields(Optional Index As Object = Nothing) As Object
            Return Fields(Index, Function(f) True)
        End Function

        Public Property PivotRowAxis As New PivotAxis With {.PivotLines = New PivotLines}

        ''' <summary>Raises SheetPivotTableUpdate, as a refresh does.</summary>
        Public Function RefreshTable() As Boolean
            _Sheet.Application.RaiseSheetPivotTableUpdate(_Sheet, Me)
            Return True
        End Function

        Public Sub RowAxisLayout(RowLayout As XlLayoutRowType)
        End Sub

        Public ReadOnly Property RowFields(Optional Index As Object = Nothing) As Object
            Get
                Return Fields(Index, Function(f) f.Orientation = XlPivotFieldOrientation.xlRowField)
            End Get
        End Property

        Public Property TableRange1 As Range

        Public Property TableRange2 As Range

        Public Property TableStyle2 As Object

        Public ReadOnly Property VisibleFields(Optional Index As Object = Nothing) As Object
            Get
                Return Fields(Index, Function(f) f.Orientation <> XlPivotFieldOrientation.xlHidden)
            End Get
        End Property

    End Class

End Namespace
