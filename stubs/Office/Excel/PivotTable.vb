' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the PivotTable object, with the members the add-in calls.

Imports System.Data

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>A pivot table placed on a sheet: its cache, its fields by orientation, and what is set.</summary>
    Public Class PivotTable
        Friend _Sheet As Worksheet
        Friend ReadOnly _Fields As New PivotFields
        ''' <summary>The cells the last layout wrote, by cell key, with what each shows.</summary>
        Friend ReadOnly _Cells As New Dictionary(Of Long, PivotCell)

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

        ''' <summary>Rebuilds the items from the source and lays the table out again, then raises
        ''' SheetPivotTableUpdate, as a refresh does.</summary>
        Public Function RefreshTable() As Boolean
            Dim data As DataTable = PivotCache().Records(_Sheet)
            If data IsNot Nothing Then
                UpdateItems(data)
                Layout(data)
            End If
            _Sheet.Application.RaiseSheetPivotTableUpdate(_Sheet, Me)
            Return True
        End Function

        ''' <summary>The text a source value shows as an item.</summary>
        Private Shared Function ItemName(value As Object) As String
            Return FormatText(If(TypeOf value Is DBNull, Nothing, value), "General")
        End Function

        ''' <summary>Adds an item for each new value of a field's column and sets each item's RecordCount
        ''' to its number of rows (0 when they are gone).</summary>
        Friend Sub UpdateItems(data As DataTable)
            For Each field As PivotField In _Fields.Items
                If Not data.Columns.Contains(field.SourceName) Then Continue For
                Dim names As List(Of String) = data.Rows.Cast(Of DataRow).Select(Function(row) ItemName(row(field.SourceName))).ToList()
                Dim items As PivotItems = CType(field.PivotItems(), PivotItems)
                For Each name As String In names.Distinct()
                    If Not items.Items.Cast(Of PivotItem).Any(Function(i) i.Name = name) Then items.Add(name)
                Next
                For Each item As PivotItem In items.Items
                    item.RecordCount = names.Where(Function(n) n = item.Name).Count()
                Next
            Next
        End Sub

        ''' <summary>Lays the table out at its first cell from the source rows, in compact form: a header
        ''' row, a row per visible item with records of the first row field with the sum of each data
        ''' field, and a grand total row. Each cell written keeps its PivotCell.</summary>
        Private Sub Layout(data As DataTable)
            Dim rowField As PivotField = CType(RowFields, PivotFields).Items.Cast(Of PivotField).FirstOrDefault()
            If rowField Is Nothing Then Return
            Dim valueFields As List(Of PivotField) = CType(DataFields, PivotFields).Items.Cast(Of PivotField).ToList()
            Dim items As List(Of PivotItem) = CType(rowField.PivotItems(), PivotItems).Items.Cast(Of PivotItem).Where(Function(i) i.Visible AndAlso i.RecordCount > 0).ToList()
            Dim sum = Function(field As PivotField, item As PivotItem) data.Rows.Cast(Of DataRow).
                Where(Function(row) item Is Nothing OrElse ItemName(row(rowField.SourceName)) = item.Name).
                Select(Function(row) row(field.SourceName)).OfType(Of Double).Sum()
            Dim top As Area = TableRange1.First
            _Sheet.ClearArea({top}, True, False)
            _Cells.Clear()
            _Sheet.SetContent(top.R1, top.C1, "Row Labels", 0)
            For Each field As PivotField In valueFields
                _Sheet.SetContent(top.R1, top.C1 + 1 + valueFields.IndexOf(field), If(field.Caption, "Sum of " & field.SourceName), 0)
            Next
            For row As Integer = 0 To items.Count
                Dim item As PivotItem = If(row < items.Count, items(row), Nothing)
                Dim r As Integer = top.R1 + 1 + row
                _Sheet.SetContent(r, top.C1, If(item Is Nothing, "Grand Total", item.Name), 0)
                For Each field As PivotField In valueFields
                    Dim c As Integer = top.C1 + 1 + valueFields.IndexOf(field)
                    Dim cell As New PivotCell With {.PivotCellType = If(item Is Nothing, XlPivotCellType.xlPivotCellGrandTotal, XlPivotCellType.xlPivotCellValue),
                        .DataField = field, .PivotField = field, .Range = New Range(_Sheet, r, c, r, c), .ColumnItems = New PivotItemList, .RowItems = New PivotItemList}
                    If item IsNot Nothing Then cell.RowItems.Items.Add(item)
                    _Sheet.SetContent(r, c, sum(field, item), 0)
                    _Cells(r * KeyBase + c) = cell
                Next
            Next
            TableRange1 = New Range(_Sheet, top.R1, top.C1, top.R1 + 1 + items.Count, top.C1 + valueFields.Count)
            TableRange2 = TableRange1
            DataBodyRange = If(valueFields.Count = 0, Nothing, New Range(_Sheet, top.R1 + 1, top.C1 + 1, top.R1 + 1 + items.Count, top.C1 + valueFields.Count))
        End Sub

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
