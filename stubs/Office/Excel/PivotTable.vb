' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the PivotTable object, with the members the add-in calls.

Imports System.Data

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>A pivot table placed on a sheet: its cache, its fields by orientation, and what is set.</summary>
    Public Class PivotTable
        Friend _Sheet As Worksheet
        Friend ReadOnly _Fields As New PivotFields
        ''' <summary>The source rows the last refresh read.</summary>
        Private _Data As DataTable
        ''' <summary>The cells the last layout wrote, by cell key, with what each shows.</summary>
        Friend ReadOnly _Cells As New Dictionary(Of Long, PivotCell)

        ''' <summary>The fields of one orientation by position (all but hidden ones for VisibleFields), or one of them.</summary>
        Private Function Fields(index As Object, keep As Func(Of PivotField, Boolean)) As Object
            Dim result As New PivotFields
            result.Items.AddRange(_Fields.Items.Cast(Of PivotField).Where(keep).OrderBy(Function(f) f._Order))
            If IsMissing(index) Then Return result
            Return result.Item(index)
        End Function

        ''' <summary>Puts the field last among the data fields (captioned "Sum of" its name unless a caption is given).</summary>
        Public Function AddDataField(Field As Object, Optional Caption As Object = Nothing, Optional [Function] As Object = Nothing) As PivotField
            Dim result As PivotField = CType(Field, PivotField)
            result.Orientation = XlPivotFieldOrientation.xlDataField
            result.Caption = If(IsMissing(Caption), "Sum of " & result.SourceName, CStr(Caption))
            If Not IsMissing([Function]) Then result.Function = CType([Function], XlConsolidationFunction)
            Relayout()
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
            Dim result As New PivotFields
            result.Items.AddRange(_Fields.Items)
            If IsMissing(Index) Then Return result
            Return result.Item(Index)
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
            _Data = data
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

        ''' <summary>Lays the table out again from the rows the last refresh read, as Excel does after a
        ''' change of the fields or items.</summary>
        Friend Sub Relayout()
            If _Data IsNot Nothing Then Layout(_Data)
        End Sub

        ''' <summary>A source row's item of a field.</summary>
        Private Shared Function ItemOf(field As PivotField, row As DataRow) As PivotItem
            Dim name As String = ItemName(row(field.SourceName))
            Return CType(field.PivotItems(), PivotItems).Items.Cast(Of PivotItem).First(Function(i) i.Name = name)
        End Function

        ''' <summary>Adds a line for each visible item with records of the row field after the path, each
        ''' followed by the lines of the next row field within it unless the item hides its detail.</summary>
        Private Shared Sub AddLines(fields As List(Of PivotField), path As List(Of PivotItem), records As List(Of DataRow), lines As List(Of Tuple(Of PivotItem, List(Of PivotItem), List(Of DataRow))))
            If path.Count = fields.Count Then Return
            Dim field As PivotField = fields(path.Count)
            For Each item As PivotItem In CType(field.VisibleItems, PivotItems).Items
                Dim rows As List(Of DataRow) = records.Where(Function(row) ItemOf(field, row) Is item).ToList()
                If rows.Count = 0 Then Continue For
                Dim itemPath As New List(Of PivotItem)(path) From {item}
                lines.Add(Tuple.Create(item, itemPath, rows))
                If item.ShowDetail Then AddLines(fields, itemPath, rows, lines)
            Next
        End Sub

        ''' <summary>Adds a line of one cell to an axis.</summary>
        Private Shared Sub AddLine(axis As PivotAxis, cell As PivotCell)
            Dim line As New PivotLine With {.PivotLineCells = New PivotLineCells}
            line.PivotLineCells.Items.Add(cell)
            axis.PivotLines.Items.Add(line)
        End Sub

        ''' <summary>Writes a cell of the table and keeps what it shows.</summary>
        Private Function Put(r As Integer, c As Integer, value As Object, type As XlPivotCellType, field As PivotField, item As PivotItem, Optional rowItems As List(Of PivotItem) = Nothing, Optional columnItem As PivotItem = Nothing) As PivotCell
            _Sheet.SetContent(r, c, value, 0)
            Dim cell As New PivotCell With {.PivotCellType = type, .PivotField = field, .PivotItem = item, .Range = New Range(_Sheet, r, c, r, c), .ColumnItems = New PivotItemList, .RowItems = New PivotItemList,
                .DataField = If(field IsNot Nothing AndAlso field.Orientation = XlPivotFieldOrientation.xlDataField, field, Nothing)}
            If rowItems IsNot Nothing Then cell.RowItems.Items.AddRange(rowItems)
            If columnItem IsNot Nothing Then cell.ColumnItems.Items.Add(columnItem)
            _Cells(r * KeyBase + c) = cell
            Return cell
        End Function

        ''' <summary>Lays the table out at its first cell from the source rows whose items are visible in its
        ''' row, column and page fields, in compact form: header rows, a line per item with records of the
        ''' row fields (nested by position), a column per item of the first column field and data field,
        ''' the sums of each data field, and grand totals. Each cell written keeps its PivotCell; the axes
        ''' list their lines and the fields their ranges.</summary>
        Private Sub Layout(data As DataTable)
            Dim labelFields As List(Of PivotField) = CType(RowFields, PivotFields).Items.Cast(Of PivotField).Where(Function(f) data.Columns.Contains(f.SourceName)).ToList()
            Dim columnField As PivotField = CType(ColumnFields, PivotFields).Items.Cast(Of PivotField).FirstOrDefault(Function(f) data.Columns.Contains(f.SourceName))
            Dim valueFields As List(Of PivotField) = CType(DataFields, PivotFields).Items.Cast(Of PivotField).ToList()
            Dim filters As List(Of PivotField) = CType(VisibleFields, PivotFields).Items.Cast(Of PivotField).Where(Function(f) f.Orientation <> XlPivotFieldOrientation.xlDataField AndAlso data.Columns.Contains(f.SourceName)).ToList()
            Dim records As List(Of DataRow) = data.Rows.Cast(Of DataRow).Where(Function(row) filters.All(Function(f) ItemOf(f, row).Visible)).ToList()
            Dim lines As New List(Of Tuple(Of PivotItem, List(Of PivotItem), List(Of DataRow)))
            AddLines(labelFields, New List(Of PivotItem), records, lines)
            lines.Add(Tuple.Create(CType(Nothing, PivotItem), New List(Of PivotItem), records))
            Dim columnItems As New List(Of PivotItem)
            If columnField IsNot Nothing Then columnItems.AddRange(CType(columnField.VisibleItems, PivotItems).Items.Cast(Of PivotItem).Where(Function(i) records.Any(Function(row) ItemOf(columnField, row) Is i)))
            columnItems.Add(Nothing)
            Dim columns As List(Of Tuple(Of PivotItem, PivotField)) = columnItems.SelectMany(Function(i) valueFields.Select(Function(f) Tuple.Create(i, f))).ToList()
            Dim top As Area = TableRange1.First
            _Sheet.ClearArea({top}, True, False)
            _Cells.Clear()
            PivotRowAxis.PivotLines.Items.Clear()
            PivotColumnAxis.PivotLines.Items.Clear()
            TableRange1 = New Range(_Sheet, top.R1, top.C1, top.R1, top.C1)
            TableRange2 = TableRange1
            DataBodyRange = Nothing
            If labelFields.Count = 0 AndAlso columns.Count = 0 Then Return
            Dim labels As Integer = If(labelFields.Count = 0 AndAlso columnField Is Nothing, 0, 1)
            Dim heads As Integer = If(columnField Is Nothing, 1, 2)
            Dim r0 As Integer = top.R1 + heads, c0 As Integer = top.C1 + labels
            If labels = 1 Then Put(r0 - 1, top.C1, If(labelFields.Count = 0, Nothing, "Row Labels"), XlPivotCellType.xlPivotCellPivotField, labelFields.FirstOrDefault(), Nothing)
            If columnField IsNot Nothing Then
                Put(top.R1, top.C1, If(valueFields.Count = 1, valueFields(0).Caption, Nothing), XlPivotCellType.xlPivotCellDataField, valueFields.FirstOrDefault(), Nothing)
                columnField.LabelRange = Put(top.R1, c0, "Column Labels", XlPivotCellType.xlPivotCellPivotField, columnField, Nothing).Range
            End If
            For i As Integer = 0 To columns.Count - 1
                Dim item As PivotItem = columns(i).Item1, field As PivotField = columns(i).Item2
                Dim text As String = If(columnField Is Nothing, field.Caption, If(item Is Nothing, "Grand Total", item.Name) & If(valueFields.Count > 1, " " & field.Caption, ""))
                Dim head As PivotCell = Put(r0 - 1, c0 + i, text, If(columnField Is Nothing, XlPivotCellType.xlPivotCellDataField, If(item Is Nothing, XlPivotCellType.xlPivotCellGrandTotal, XlPivotCellType.xlPivotCellPivotItem)), If(item Is Nothing, field, columnField), item)
                If columnField IsNot Nothing Then AddLine(PivotColumnAxis, head)
            Next
            If labelFields.Count = 0 Then lines.RemoveRange(0, lines.Count - 1)
            For l As Integer = 0 To lines.Count - 1
                Dim r As Integer = r0 + l, item As PivotItem = lines(l).Item1, path As List(Of PivotItem) = lines(l).Item2
                If labels = 1 Then
                    Dim label As PivotCell = Put(r, top.C1, If(item Is Nothing, If(labelFields.Count = 0, Nothing, "Grand Total"), item.Name), If(item Is Nothing, XlPivotCellType.xlPivotCellGrandTotal, XlPivotCellType.xlPivotCellPivotItem), item?.Parent, item, path)
                    AddLine(PivotRowAxis, label)
                End If
                For i As Integer = 0 To columns.Count - 1
                    Dim columnItem As PivotItem = columns(i).Item1, field As PivotField = columns(i).Item2
                    Dim cellRows As List(Of DataRow) = lines(l).Item3.Where(Function(row) columnItem Is Nothing OrElse ItemOf(columnField, row) Is columnItem).ToList()
                    Put(r, c0 + i, If(cellRows.Count = 0, Nothing, CObj(cellRows.Select(Function(row) row(field.SourceName)).OfType(Of Double).Sum())), If(item Is Nothing OrElse (columnItem Is Nothing AndAlso columnField IsNot Nothing), XlPivotCellType.xlPivotCellGrandTotal, XlPivotCellType.xlPivotCellValue), field, Nothing, path, columnItem)
                Next
            Next
            Dim bottom As Integer = r0 + lines.Count - 1
            TableRange1 = New Range(_Sheet, top.R1, top.C1, bottom, Math.Max(top.C1, c0 + columns.Count - 1))
            TableRange2 = TableRange1
            If columns.Count > 0 Then DataBodyRange = New Range(_Sheet, r0, c0, bottom, c0 + columns.Count - 1)
            For Each field As PivotField In labelFields
                Dim own As List(Of Integer) = Enumerable.Range(0, lines.Count).Where(Function(l) lines(l).Item1?.Parent Is field).DefaultIfEmpty(0).ToList()
                field.DataRange = New Range(_Sheet, r0 + own.First(), top.C1, r0 + own.Last(), top.C1)
                field.LabelRange = New Range(_Sheet, r0 - 1, top.C1, r0 - 1, top.C1)
            Next
            If columnField IsNot Nothing Then columnField.DataRange = New Range(_Sheet, r0 - 1, c0, r0 - 1, c0 + Math.Max(0, columns.Count - valueFields.Count - 1))
            For Each field As PivotField In valueFields
                Dim own As List(Of Integer) = Enumerable.Range(0, columns.Count).Where(Function(i) columns(i).Item2 Is field).ToList()
                field.DataRange = New Range(_Sheet, own.Select(Function(i) New Area(r0, c0 + i, bottom, c0 + i)))
                field.LabelRange = New Range(_Sheet, r0 - 1, c0 + own.First(), r0 - 1, c0 + own.First())
            Next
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

        Private _TableStyle2 As Object = New TableStyle With {.Name = "PivotStyleLight16"}

        ''' <summary>The pivot style, Excel's default for a new pivot table; set by name or as a style.</summary>
        Public Property TableStyle2 As Object
            Get
                Return _TableStyle2
            End Get
            Set(value As Object)
                _TableStyle2 = If(TypeOf value Is String, New TableStyle With {.Name = CStr(value)}, value)
            End Set
        End Property

        Public ReadOnly Property VisibleFields(Optional Index As Object = Nothing) As Object
            Get
                Return Fields(Index, Function(f) f.Orientation <> XlPivotFieldOrientation.xlHidden)
            End Get
        End Property

    End Class

End Namespace
