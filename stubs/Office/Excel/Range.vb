' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the Range object, with the members the add-in calls.

Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>One or more areas of cells on a worksheet. Rows and Columns return the same cells as
    ''' a collection of rows or of columns.</summary>
    Public Class Range
        Implements IEnumerable

        Friend ReadOnly _Sheet As Worksheet
        Friend ReadOnly _Areas As List(Of Area)
        ''' <summary>0: cells, 1: rows, 2: columns.</summary>
        Friend ReadOnly _Mode As Integer

        Friend Sub New(sheet As Worksheet, areas As IEnumerable(Of Area), Optional mode As Integer = 0)
            _Sheet = sheet
            _Areas = New List(Of Area)(areas)
            _Mode = mode
        End Sub

        Friend Sub New(sheet As Worksheet, r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer)
            Me.New(sheet, {New Area(r1, c1, r2, c2)})
        End Sub

        Friend ReadOnly Property First As Area
            Get
                Return _Areas(0)
            End Get
        End Property

        Private Function CellAt(r As Integer, c As Integer) As Range
            If r < 1 OrElse c < 1 OrElse r > MaxRow OrElse c > MaxColumn Then Throw Fail("Application-defined or object-defined error")
            Return New Range(_Sheet, r, c, r, c)
        End Function

        Private ReadOnly Property App As Application
            Get
                Return _Sheet.Application
            End Get
        End Property

#Region "Navigation"
        Default Public ReadOnly Property _Default(RowIndex As Object, Optional ColumnIndex As Object = Nothing) As Object
            Get
                Return Item(RowIndex, ColumnIndex)
            End Get
        End Property

        ''' <summary>A cell relative to the range, or with one index the n-th cell, row or column; a text
        ''' index is an address relative to the range ("5:6" on Rows).</summary>
        Public ReadOnly Property Item(RowIndex As Object, Optional ColumnIndex As Object = Nothing) As Object
            Get
                Dim a As Area = First
                If TypeOf RowIndex Is String AndAlso IsMissing(ColumnIndex) Then
                    Dim sheetName As String = Nothing
                    Dim parsed As List(Of Area) = ParseAreas(CStr(RowIndex), sheetName)
                    If parsed Is Nothing Then Throw Fail("Application-defined or object-defined error")
                    Dim moved As New List(Of Area)
                    For Each p As Area In parsed
                        If p.EntireRows Then
                            moved.Add(New Area(a.R1 + p.R1 - 1, a.C1, a.R1 + p.R2 - 1, a.C2))
                        ElseIf p.EntireColumns Then
                            moved.Add(New Area(a.R1, a.C1 + p.C1 - 1, a.R2, a.C1 + p.C2 - 1))
                        Else
                            moved.Add(New Area(a.R1 + p.R1 - 1, a.C1 + p.C1 - 1, a.R1 + p.R2 - 1, a.C1 + p.C2 - 1))
                        End If
                    Next
                    Return New Range(_Sheet, moved)
                End If
                Dim i As Integer = CInt(RowIndex)
                If Not IsMissing(ColumnIndex) Then
                    Dim j As Integer = If(TypeOf ColumnIndex Is String, ColumnNumber(CStr(ColumnIndex)), CInt(ColumnIndex))
                    Return CellAt(a.R1 + i - 1, a.C1 + j - 1)
                End If
                Select Case _Mode
                    Case 1 : Return New Range(_Sheet, a.R1 + i - 1, a.C1, a.R1 + i - 1, a.C2)
                    Case 2 : Return New Range(_Sheet, {New Area(a.R1, a.C1 + i - 1, a.R2, a.C1 + i - 1)}, 2)
                End Select
                Return CellAt(a.R1 + (i - 1) \ a.Columns, a.C1 + (i - 1) Mod a.Columns)
            End Get
        End Property

        ''' <summary>
        ''' Every setter with an empty body in this class, this one included, silently ignores the
        ''' value in this stub, whereas Excel exposes each of those properties as read-only.
        ''' </summary>
        Public Property Application As Application
            Get
                Return App
            End Get
            Set(value As Application)
            End Set
        End Property

        Public Property Areas As Areas
            Get
                Dim result As New Areas
                For Each a As Area In _Areas
                    result.Items.Add(New Range(_Sheet, {a}))
                Next
                Return result
            End Get
            Set(value As Areas)
            End Set
        End Property

        Public Property Cells As Range
            Get
                Return New Range(_Sheet, _Areas)
            End Get
            Set(value As Range)
            End Set
        End Property

        Public Property Rows As Range
            Get
                Return New Range(_Sheet, _Areas, 1)
            End Get
            Set(value As Range)
            End Set
        End Property

        Public Property Columns As Range
            Get
                Return New Range(_Sheet, _Areas, 2)
            End Get
            Set(value As Range)
            End Set
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Select Case _Mode
                    Case 1 : Return First.Rows
                    Case 2 : Return First.Columns
                End Select
                Dim n As Long = 0
                For Each a As Area In _Areas
                    n += CLng(a.Rows) * a.Columns
                Next
                If n > Integer.MaxValue Then Throw New COMException("Overflow", ExcelError)
                Return CInt(n)
            End Get
        End Property

        Public Property Row As Integer
            Get
                Return First.R1
            End Get
            Set(value As Integer)
            End Set
        End Property

        Public Property Column As Integer
            Get
                Return First.C1
            End Get
            Set(value As Integer)
            End Set
        End Property

        Public Property EntireRow As Range
            Get
                Return New Range(_Sheet, _Areas.Select(Function(a) New Area(a.R1, 1, a.R2, MaxColumn)))
            End Get
            Set(value As Range)
            End Set
        End Property

        Public Property EntireColumn As Range
            Get
                Return New Range(_Sheet, _Areas.Select(Function(a) New Area(1, a.C1, MaxRow, a.C2)))
            End Get
            Set(value As Range)
            End Set
        End Property

        Public ReadOnly Property Offset(Optional RowOffset As Object = Nothing, Optional ColumnOffset As Object = Nothing) As Range
            Get
                Dim dr As Integer = If(IsMissing(RowOffset), 0, CInt(RowOffset))
                Dim dc As Integer = If(IsMissing(ColumnOffset), 0, CInt(ColumnOffset))
                Dim moved As New List(Of Area)
                For Each a As Area In _Areas
                    If a.R1 + dr < 1 OrElse a.R2 + dr > MaxRow OrElse a.C1 + dc < 1 OrElse a.C2 + dc > MaxColumn Then Throw Fail("Application-defined or object-defined error")
                    moved.Add(New Area(a.R1 + dr, a.C1 + dc, a.R2 + dr, a.C2 + dc))
                Next
                Return New Range(_Sheet, moved)
            End Get
        End Property

        Public ReadOnly Property Resize(Optional RowSize As Object = Nothing, Optional ColumnSize As Object = Nothing) As Range
            Get
                Dim a As Area = First
                Dim rows As Integer = If(IsMissing(RowSize), a.Rows, CInt(RowSize))
                Dim columns As Integer = If(IsMissing(ColumnSize), a.Columns, CInt(ColumnSize))
                If rows < 1 OrElse columns < 1 Then Throw Fail("Application-defined or object-defined error")
                Return New Range(_Sheet, a.R1, a.C1, a.R1 + rows - 1, a.C1 + columns - 1)
            End Get
        End Property

        ''' <summary>The block of non-empty cells around the range, bounded by empty rows and columns.</summary>
        Public Property CurrentRegion As Range
            Get
                Dim a As Area = First
                Dim grown As Boolean = True
                Do While grown
                    grown = False
                    Dim ring As New Area(Math.Max(1, a.R1 - 1), Math.Max(1, a.C1 - 1), Math.Min(MaxRow, a.R2 + 1), Math.Min(MaxColumn, a.C2 + 1))
                    For Each key As Long In _Sheet.KeysIn(ring, True)
                        Dim r As Integer = CInt(key \ KeyBase), c As Integer = CInt(key Mod KeyBase)
                        If Not a.Contains(r, c) Then
                            a = New Area(Math.Min(a.R1, r), Math.Min(a.C1, c), Math.Max(a.R2, r), Math.Max(a.C2, c))
                            grown = True
                        End If
                    Next
                Loop
                Return New Range(_Sheet, {a})
            End Get
            Set(value As Range)
            End Set
        End Property

        ''' <summary>
        ''' This stub always returns just the first cell and ignores any merge, whereas Excel
        ''' returns the whole merged block that contains the cell, or the cell itself when it is not
        ''' merged.
        ''' </summary>
        Public Property MergeArea As Range
            Get
                Return CellAt(First.R1, First.C1)
            End Get
            Set(value As Range)
            End Set
        End Property

        Public Property Worksheet As Worksheet
            Get
                Return _Sheet
            End Get
            Set(value As Worksheet)
            End Set
        End Property

        Public Property Parent As Object
            Get
                Return _Sheet
            End Get
            Set(value As Object)
            End Set
        End Property

        ''' <summary>The table that holds the range's first cell, or Nothing.</summary>
        Public Property ListObject As ListObject
            Get
                For Each lo As ListObject In _Sheet.ListObjects
                    If lo._Area.Contains(First.R1, First.C1) Then Return lo
                Next
                Return Nothing
            End Get
            Set(value As ListObject)
            End Set
        End Property

        ''' <summary>What the first cell shows of a pivot table laid out over it; Nothing outside pivot tables.</summary>
        Public Property PivotCell As PivotCell
            Get
                Dim result As PivotCell = Nothing
                For Each table As PivotTable In _Sheet._PivotTables
                    If table._Cells.TryGetValue(First.R1 * KeyBase + First.C1, result) Then Return result
                Next
                ' Outside a pivot table this stub returns Nothing, whereas Excel raises an error
                ' when PivotCell is read on a cell that no pivot table covers.
                Return Nothing
            End Get
            Set(value As PivotCell)
            End Set
        End Property

        ''' <summary>
        ''' This is a plain auto-property in the stub that stays Nothing until something assigns it,
        ''' whereas Excel works out the dependent cells from formulas and raises an error when there
        ''' are none.
        ''' </summary>
        Public Property DirectDependents As Range

        ''' <summary>
        ''' This is a plain auto-property that holds whatever was assigned, whereas Excel traces the
        ''' cells this range's formulas refer to and raises an error when there are none.
        ''' </summary>
        Public Property DirectPrecedents As Range

        ''' <summary>
        ''' RelativeTo is ignored, and the R1C1 branch also ignores RowAbsolute and ColumnAbsolute.
        ''' In Excel those arguments yield relative R[n]C[n] references measured from RelativeTo.
        ''' </summary>
        Public ReadOnly Property Address(Optional RowAbsolute As Object = Nothing, Optional ColumnAbsolute As Object = Nothing, Optional ReferenceStyle As XlReferenceStyle = Nothing, Optional External As Object = Nothing, Optional RelativeTo As Object = Nothing) As String
            Get
                Dim parts As New List(Of String)
                For Each a As Area In _Areas
                    parts.Add(If(ReferenceStyle = XlReferenceStyle.xlR1C1, FormatAreaR1C1(a), FormatArea(a, Flag(RowAbsolute, True), Flag(ColumnAbsolute, True))))
                Next
                Dim text As String = String.Join(",", parts)
                If Flag(External, False) Then
                    Dim prefix As String = "[" & _Sheet.Workbook.Name & "]" & _Sheet.Name
                    text = If(QuoteSheet(prefix) = prefix, prefix, "'" & prefix.Replace("'", "''") & "'") & "!" & text
                End If
                Return text
            End Get
        End Property

        Public ReadOnly Property AddressLocal(Optional RowAbsolute As Object = Nothing, Optional ColumnAbsolute As Object = Nothing, Optional ReferenceStyle As XlReferenceStyle = Nothing, Optional External As Object = Nothing, Optional RelativeTo As Object = Nothing) As String
            Get
                ' This stub returns exactly what Address returns, whereas Excel's AddressLocal
                ' writes the address in the user's language.
                Return Address(RowAbsolute, ColumnAbsolute, ReferenceStyle, External, RelativeTo)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Enumerate().GetEnumerator()
        End Function

        Private Iterator Function Enumerate() As IEnumerable(Of Range)
            For Each a As Area In _Areas
                Select Case _Mode
                    Case 1
                        For r As Integer = a.R1 To a.R2
                            Yield New Range(_Sheet, r, a.C1, r, a.C2)
                        Next
                    Case 2
                        For c As Integer = a.C1 To a.C2
                            Yield New Range(_Sheet, {New Area(a.R1, c, a.R2, c)}, 2)
                        Next
                    Case Else
                        For r As Integer = a.R1 To a.R2
                            For c As Integer = a.C1 To a.C2
                                Yield New Range(_Sheet, r, c, r, c)
                            Next
                        Next
                End Select
            Next
        End Function
#End Region

#Region "Contents"
        ''' <summary>Reads each cell of the first area: a scalar for one cell, a 1-based Object(,) for several.</summary>
        Private Function Read(reader As Func(Of Integer, Integer, Object)) As Object
            Dim a As Area = First
            If a.Rows = 1 AndAlso a.Columns = 1 Then Return reader(a.R1, a.C1)
            Dim result As Object(,) = CType(Array.CreateInstance(GetType(Object), {a.Rows, a.Columns}, {1, 1}), Object(,))
            For r As Integer = a.R1 To a.R2
                For c As Integer = a.C1 To a.C2
                    result(r - a.R1 + 1, c - a.C1 + 1) = reader(r, c)
                Next
            Next
            Return result
        End Function

        ''' <summary>Writes a scalar to every cell, or an array (any lower bound; one dimension fills each row).</summary>
        Private Sub Write(value As Object, kind As Integer)
            For Each a As Area In _Areas
                Dim arr As Array = TryCast(value, Array)
                For r As Integer = a.R1 To a.R2
                    For c As Integer = a.C1 To a.C2
                        Dim v As Object = value
                        If arr IsNot Nothing Then
                            Dim i As Integer = r - a.R1, j As Integer = c - a.C1
                            If arr.Rank = 1 Then
                                v = If(j < arr.Length, arr.GetValue(arr.GetLowerBound(0) + j), New ErrorWrapper(-2146826246))
                            ElseIf i < arr.GetLength(0) AndAlso j < arr.GetLength(1) Then
                                v = arr.GetValue(arr.GetLowerBound(0) + i, arr.GetLowerBound(1) + j)
                            Else
                                v = New ErrorWrapper(-2146826246)
                            End If
                        End If
                        _Sheet.SetContent(r, c, v, kind)
                    Next
                Next
            Next
            _Sheet.Changed(Me)
        End Sub

        ''' <summary>
        ''' RangeValueDataType is ignored, so the value is always returned, whereas Excel returns
        ''' other representations, such as XML spreadsheet text, for some data types.
        ''' </summary>
        Public Property Value(Optional RangeValueDataType As Object = Nothing) As Object
            Get
                Return Read(Function(r, c) _Sheet.CellValue(r, c, 0))
            End Get
            Set(value As Object)
                Write(value, 0)
            End Set
        End Property

        Public Property Value2 As Object
            Get
                Return Read(Function(r, c) ToValue2(_Sheet.CellValue(r, c, 0)))
            End Get
            Set(value As Object)
                Write(value, 0)
            End Set
        End Property

        Public Property Formula As Object
            Get
                Return Read(Function(r, c) _Sheet.CellFormula(r, c, False))
            End Get
            Set(value As Object)
                Write(value, 1)
            End Set
        End Property

        Public Property FormulaLocal As Object
            Get
                ' This stub returns the same text as Formula, whereas Excel's FormulaLocal uses
                ' the user's language for function names and separators. NumberFormatLocal and
                ' FormulaR1C1Local below behave the same way here.
                Return Formula
            End Get
            Set(value As Object)
                Formula = value
            End Set
        End Property

        Public Property FormulaR1C1 As Object
            Get
                Return Read(Function(r, c) _Sheet.CellFormula(r, c, True))
            End Get
            Set(value As Object)
                Write(value, 2)
            End Set
        End Property

        Public Property FormulaR1C1Local As Object
            Get
                Return FormulaR1C1
            End Get
            Set(value As Object)
                FormulaR1C1 = value
            End Set
        End Property

        ''' <summary>True, False, or DBNull when only some cells hold formulas.</summary>
        Public Property HasFormula As Object
            Get
                Return Common(Function(r, c) _Sheet.GetCell(r, c)?.Formula IsNot Nothing)
            End Get
            Set(value As Object)
            End Set
        End Property

        ''' <summary>The shown text; DBNull when the cells show different texts.</summary>
        Public Property Text As Object
            Get
                Return Common(Function(r, c) FormatText(_Sheet.CellValue(r, c, 0), CStr(_Sheet.StyleOf(r, c, "NumberFormat"))))
            End Get
            Set(value As Object)
            End Set
        End Property

        ''' <summary>The value all cells of the first area share, or DBNull.</summary>
        Private Function Common(reader As Func(Of Integer, Integer, Object)) As Object
            Dim a As Area = First
            Dim result As Object = reader(a.R1, a.C1)
            ' For blocks over 100,000 cells this stub returns the first cell's result without
            ' comparing the rest. Excel still returns Null when such a block is mixed.
            If CLng(a.Rows) * a.Columns > 100000 Then Return result
            For r As Integer = a.R1 To a.R2
                For c As Integer = a.C1 To a.C2
                    If Not Equals(reader(r, c), result) Then Return DBNull.Value
                Next
            Next
            Return result
        End Function

        Public Function Clear() As Object
            _Sheet.ClearArea(_Areas, True, True)
            _Sheet.Changed(Me)
            Return True
        End Function

        Public Function ClearContents() As Object
            _Sheet.ClearArea(_Areas, True, False)
            _Sheet.Changed(Me)
            Return True
        End Function

        Public Function ClearFormats() As Object
            _Sheet.ClearArea(_Areas, False, True)
            Return True
        End Function

        ''' <summary>
        ''' MatchByte and SearchFormat are ignored, and MatchCase falls back to False on each call,
        ''' unlike Excel, which applies SearchFormat through Application.FindFormat.
        ''' </summary>
        Public Function Find(What As Object, Optional After As Object = Nothing, Optional LookIn As Object = Nothing, Optional LookAt As Object = Nothing, Optional SearchOrder As Object = Nothing, Optional SearchDirection As XlSearchDirection = Nothing, Optional MatchCase As Object = Nothing, Optional MatchByte As Object = Nothing, Optional SearchFormat As Object = Nothing) As Range
            Dim s As FindSettings = App._Find
            s.What = FormatText(ToStored(What, "@"), "General")
            If Not IsMissing(LookIn) Then s.LookIn = CInt(LookIn)
            If Not IsMissing(LookAt) Then s.LookAt = CInt(LookAt)
            If Not IsMissing(SearchOrder) Then s.ByColumns = CInt(SearchOrder) = 2
            s.Previous = SearchDirection = 2
            s.MatchCase = Flag(MatchCase, False)
            Return FindNext(After)
        End Function

        ''' <summary>Continues the last Find after a cell, wrapping around to the range's start.</summary>
        Public Function FindNext(Optional After As Object = Nothing) As Range
            Dim s As FindSettings = App._Find
            Dim hits As New List(Of Long)
            For Each key As Long In _Sheet.KeysIn(_Areas, True)
                Dim r As Integer = CInt(key \ KeyBase), c As Integer = CInt(key Mod KeyBase)
                Dim text As String = If(s.LookIn = XlFindLookIn.xlValues, CStr(CellAt(r, c).Text), CStr(_Sheet.CellFormula(r, c, False)))
                Dim comparison As StringComparison = If(s.MatchCase, StringComparison.CurrentCulture, StringComparison.CurrentCultureIgnoreCase)
                If If(s.LookAt = XlLookAt.xlWhole, String.Equals(text, s.What, comparison), text.IndexOf(s.What, comparison) >= 0) Then hits.Add(If(s.ByColumns, CLng(c) * KeyBase + r, key))
            Next
            If hits.Count = 0 Then Return Nothing
            hits.Sort()
            If s.Previous Then hits.Reverse()
            Dim start As Range = If(IsMissing(After), CellAt(First.R1, First.C1), CType(After, Range))
            Dim startKey As Long = If(s.ByColumns, CLng(start.Column) * KeyBase + start.Row, CLng(start.Row) * KeyBase + start.Column)
            Dim found As Long = hits(0)
            For Each hit As Long In hits
                If If(s.Previous, hit < startKey, hit > startKey) Then
                    found = hit
                    Exit For
                End If
            Next
            If s.ByColumns Then Return CellAt(CInt(found Mod KeyBase), CInt(found \ KeyBase))
            Return CellAt(CInt(found \ KeyBase), CInt(found Mod KeyBase))
        End Function

        ''' <summary>
        ''' SearchOrder, MatchByte, SearchFormat and ReplaceFormat are ignored. Excel applies the
        ''' two format arguments through Application.FindFormat and Application.ReplaceFormat.
        ''' </summary>
        Public Function Replace(What As Object, Replacement As Object, Optional LookAt As Object = Nothing, Optional SearchOrder As Object = Nothing, Optional MatchCase As Object = Nothing, Optional MatchByte As Object = Nothing, Optional SearchFormat As Object = Nothing, Optional ReplaceFormat As Object = Nothing) As Boolean
            Dim pattern As String = Regex.Escape(CStr(What))
            If CInt(If(IsMissing(LookAt), XlLookAt.xlPart, LookAt)) = XlLookAt.xlWhole Then pattern = "^" & pattern & "$"
            Dim options As RegexOptions = If(Flag(MatchCase, False), RegexOptions.None, RegexOptions.IgnoreCase)
            Dim changed As Boolean = False
            For Each key As Long In _Sheet.KeysIn(_Areas, True)
                Dim item As Cell = _Sheet.Grid(key)
                Dim old As String = If(item.Formula, TryCast(item.Value, String))
                If old Is Nothing OrElse Not Regex.IsMatch(old, pattern, options) Then Continue For
                Dim r As Integer = CInt(key \ KeyBase), c As Integer = CInt(key Mod KeyBase)
                _Sheet.SetContent(r, c, Regex.Replace(old, pattern, CStr(Replacement).Replace("$", "$$"), options), If(item.Formula Is Nothing, 0, 1))
                changed = True
            Next
            If changed Then _Sheet.Changed(Me)
            Return True
        End Function

        ''' <summary>The visible cells (rows and columns not hidden), or the cells with validation.</summary>
        Public Function SpecialCells([Type] As XlCellType, Optional Value As Object = Nothing) As Range
            Dim found As New List(Of Area)
            For Each a As Area In _Areas
                Select Case [Type]
                    Case XlCellType.xlCellTypeVisible
                        For Each rows As Area In _Sheet.VisibleRuns(a.R1, a.R2, True)
                            For Each columns As Area In _Sheet.VisibleRuns(a.C1, a.C2, False)
                                found.Add(New Area(rows.R1, columns.R1, rows.R2, columns.R2))
                            Next
                        Next
                    Case XlCellType.xlCellTypeAllValidation
                        For Each key As Long In _Sheet.KeysIn({a}, False)
                            If _Sheet.Grid(key).Validation IsNot Nothing Then found.Add(New Area(CInt(key \ KeyBase), CInt(key Mod KeyBase), CInt(key \ KeyBase), CInt(key Mod KeyBase)))
                        Next
                    Case Else
                        ' Only the visible-cells and all-validation types are handled here. Excel
                        ' also supports types such as constants, formulas, blanks and the last
                        ' cell.
                        Throw Fail("SpecialCells method of Range class failed")
                End Select
            Next
            If found.Count = 0 Then Throw Fail("No cells were found.")
            Return New Range(_Sheet, found)
        End Function
#End Region

#Region "Structure"
        Public Function Insert(Optional Shift As Object = Nothing, Optional CopyOrigin As Object = Nothing) As Object
            Dim a As Area = First
            _Sheet.Shift(a, ShiftsRows(a, Shift, -4121), True)
            _Sheet.Changed(Me)
            Return True
        End Function

        Public Function Delete(Optional Shift As Object = Nothing) As Object
            Dim a As Area = First
            _Sheet.Shift(a, ShiftsRows(a, Shift, -4162), False)
            _Sheet.Changed(Me)
            Return True
        End Function

        ''' <summary>Whole rows and columns decide by themselves; otherwise the Shift argument, or the
        ''' range's shape when it is missing.</summary>
        Private Shared Function ShiftsRows(a As Area, shift As Object, vertical As Integer) As Boolean
            If a.EntireRows Then Return True
            If a.EntireColumns Then Return False
            If IsMissing(shift) Then Return a.Columns >= a.Rows
            Return CInt(shift) = vertical
        End Function

        Public Function Copy(Optional Destination As Object = Nothing) As Object
            If IsMissing(Destination) Then
                App._Clipboard = Me
                App.CutCopyMode = CType(1, XlCutCopyMode)
            Else
                CopyTo(CType(Destination, Range), True, True, False)
            End If
            Return True
        End Function

        Public Function Cut(Optional Destination As Object = Nothing) As Object
            If IsMissing(Destination) Then
                App._Clipboard = Me
                App.CutCopyMode = XlCutCopyMode.xlCut
            Else
                ' A cut with a destination is done here as copy-then-clear, so relative references
                ' in moved formulas are shifted. Excel keeps a moved formula pointing at the same
                ' cells.
                CopyTo(CType(Destination, Range), True, True, False)
                Clear()
            End If
            Return True
        End Function

        ''' <summary>Pastes the copied range: all, values (-4163), formats (-4122) or values and number formats (12); the pasted block is selected.</summary>
        Public Function PasteSpecial(Optional Paste As XlPasteType = Nothing, Optional Operation As XlPasteSpecialOperation = Nothing, Optional SkipBlanks As Object = Nothing, Optional Transpose As Object = Nothing) As Object
            Dim source As Range = App._Clipboard
            If source Is Nothing Then Throw Fail("PasteSpecial method of Range class failed")
            ' Paste types other than the three named ones paste everything here, and Operation and
            ' SkipBlanks are ignored. In Excel, xlPasteFormulas, for example, leaves formats
            ' alone, and Operation applies arithmetic to the target.
            Dim kind As Integer = If(Paste = 0, -4104, CInt(Paste))
            Dim transposed As Boolean = Flag(Transpose, False), a As Area = source.First
            source.CopyTo(Me, kind <> -4122, kind <> -4163, transposed, kind = 12)
            _Sheet.SelectRange(Resize(If(transposed, a.Columns, a.Rows), If(transposed, a.Rows, a.Columns)), CellAt(Row, Column))
            Return True
        End Function

        Friend Sub CopyTo(target As Range, contents As Boolean, formats As Boolean, transpose As Boolean, Optional numberFormatOnly As Boolean = False)
            Dim a As Area = First
            Dim copies As New List(Of KeyValuePair(Of Long, Cell))
            For r As Integer = a.R1 To a.R2
                For c As Integer = a.C1 To a.C2
                    Dim dr As Integer = If(transpose, c - a.C1, r - a.R1), dc As Integer = If(transpose, r - a.R1, c - a.C1)
                    Dim source As Cell = _Sheet.GetCell(r, c)
                    Dim copy As New Cell
                    If source IsNot Nothing Then
                        copy = source.Clone()
                        If source.Formula IsNot Nothing Then copy.Formula = FromR1C1(ToR1C1(source.Formula, r, c), target.Row + dr, target.Column + dc)
                    End If
                    copies.Add(New KeyValuePair(Of Long, Cell)(CLng(target.Row + dr) * KeyBase + target.Column + dc, copy))
                Next
            Next
            For Each pair As KeyValuePair(Of Long, Cell) In copies
                Dim destination As Cell = target._Sheet.EnsureCell(CInt(pair.Key \ KeyBase), CInt(pair.Key Mod KeyBase))
                If contents Then
                    destination.Value = pair.Value.Value
                    destination.Formula = pair.Value.Formula
                End If
                If numberFormatOnly Then
                    destination.Styles.Remove("NumberFormat")
                    If pair.Value.Styles.ContainsKey("NumberFormat") Then destination.Styles("NumberFormat") = pair.Value.Styles("NumberFormat")
                ElseIf formats Then
                    destination.Styles = New Dictionary(Of String, Object)(pair.Value.Styles)
                    destination.Validation = pair.Value.Validation
                End If
            Next
            target._Sheet.Changed(target.Resize(If(transpose, a.Columns, a.Rows), If(transpose, a.Rows, a.Columns)))
        End Sub
#End Region

#Region "Selection and filters"
        ''' <summary>Selects the range on the active sheet and raises SheetSelectionChange.</summary>
        Public Function [Select]() As Object
            If _Sheet.Application.ActiveSheet IsNot _Sheet Then Throw Fail("Select method of Range class failed")
            _Sheet.SelectRange(Me, CellAt(First.R1, First.C1))
            Return True
        End Function

        ''' <summary>Moves the active cell inside the selection, or selects the range.</summary>
        Public Function Activate() As Object
            Dim selection As Range = _Sheet._Selection
            If Count = 1 AndAlso selection IsNot Nothing AndAlso selection._Areas.Any(Function(a) a.Contains(Row, Column)) Then
                _Sheet._ActiveCell = Me
            Else
                [Select]()
            End If
            Return True
        End Function

        ''' <summary>Filters the table (or the region) on a field, or switches the filter on and off.</summary>
        Public Function AutoFilter(Optional Field As Object = Nothing, Optional Criteria1 As Object = Nothing, Optional [Operator] As XlAutoFilterOperator = Nothing, Optional Criteria2 As Object = Nothing, Optional VisibleDropDown As Object = Nothing) As Object
            ' VisibleDropDown is ignored here. In Excel, passing False hides the filter's
            ' drop-down arrow.
            Dim lo As ListObject = ListObject
            Dim filter As AutoFilter = If(lo IsNot Nothing, lo.AutoFilter, _Sheet._AutoFilter)
            If filter Is Nothing Then
                filter = New AutoFilter(_Sheet, If(Count = 1, CurrentRegion, Me).First)
                _Sheet._AutoFilter = filter
                If IsMissing(Field) Then Return True
            ElseIf IsMissing(Field) Then
                filter.ShowAllData()
                If lo Is Nothing Then _Sheet._AutoFilter = Nothing
                Return True
            End If
            Dim f As Filter = filter.Filters(CInt(Field))
            f.On = Not IsMissing(Criteria1)
            f.Criteria1 = Criteria1
            f.Operator = [Operator]
            f.Criteria2 = Criteria2
            filter.ApplyFilter()
            Return True
        End Function

        ''' <summary>Hidden rows, or hidden columns for whole columns or an item of Columns; DBNull when mixed.</summary>
        Public Property Hidden As Object
            Get
                Dim columns As Boolean = _Mode = 2 OrElse _Areas.All(Function(a) a.EntireColumns AndAlso Not a.EntireRows)
                Dim hiddenCount As Integer = 0, total As Integer = 0
                For Each a As Area In _Areas
                    For i As Integer = If(columns, a.C1, a.R1) To If(columns, a.C2, a.R2)
                        total += 1
                        If _Sheet.IsHidden(i, Not columns) Then hiddenCount += 1
                    Next
                Next
                If hiddenCount = 0 Then Return False
                If hiddenCount = total Then Return True
                Return DBNull.Value
            End Get
            Set(value As Object)
                ' This stub hides or shows the rows or columns of any range. Excel raises an error
                ' when Hidden is set on a range that is not made of whole rows or columns.
                Dim columns As Boolean = _Mode = 2 OrElse _Areas.All(Function(a) a.EntireColumns AndAlso Not a.EntireRows)
                For Each a As Area In _Areas
                    For i As Integer = If(columns, a.C1, a.R1) To If(columns, a.C2, a.R2)
                        _Sheet.SetLineStyle(i, Not columns, "Hidden", If(CBool(value), CObj(True), Nothing))
                    Next
                Next
            End Set
        End Property
#End Region

#Region "Formats"
        Friend Function GetStyle(key As String, defaultValue As Object) As Object
            ' Only the first cell is read, whereas Excel returns Null for properties such as
            ' WrapText or HorizontalAlignment when the cells differ.
            Return If(_Sheet.StyleOf(First.R1, First.C1, key), defaultValue)
        End Function

        Friend Sub SetStyle(key As String, value As Object)
            _Sheet.SetStyle(_Areas, key, value)
        End Sub

        Public Property NumberFormat As Object
            Get
                Return Common(Function(r, c) If(_Sheet.StyleOf(r, c, "NumberFormat"), "General"))
            End Get
            Set(value As Object)
                SetStyle("NumberFormat", value)
            End Set
        End Property

        Public Property NumberFormatLocal As Object
            Get
                Return NumberFormat
            End Get
            Set(value As Object)
                NumberFormat = value
            End Set
        End Property

        Public Property ColumnWidth As Object
            Get
                ' This stub returns the first column's width, whereas Excel returns Null when the
                ' columns of the range have different widths. RowHeight below does the same with
                ' rows.
                Return If(_Sheet.LineStyle(First.C1, False, "ColumnWidth"), 8.43)
            End Get
            Set(value As Object)
                For c As Integer = First.C1 To First.C2
                    _Sheet.SetLineStyle(c, False, "ColumnWidth", value)
                Next
            End Set
        End Property

        Public Property RowHeight As Object
            Get
                Return If(_Sheet.LineStyle(First.R1, True, "RowHeight"), 15.0)
            End Get
            Set(value As Object)
                For r As Integer = First.R1 To First.R2
                    _Sheet.SetLineStyle(r, True, "RowHeight", value)
                Next
            End Set
        End Property

        Public Property UseStandardWidth As Object
            Get
                Return _Sheet.LineStyle(First.C1, False, "ColumnWidth") Is Nothing
            End Get
            Set(value As Object)
                If CBool(value) Then ColumnWidth = Nothing
            End Set
        End Property

        ''' <summary>
        ''' This does nothing in this stub, whereas Excel resizes the columns or rows to fit their
        ''' contents.
        ''' </summary>
        Public Function AutoFit() As Object
            Return True
        End Function

        Public Property WrapText As Object
            Get
                Return GetStyle("WrapText", False)
            End Get
            Set(value As Object)
                SetStyle("WrapText", value)
            End Set
        End Property

        Public Property HorizontalAlignment As Object
            Get
                Return GetStyle("HorizontalAlignment", 1)
            End Get
            Set(value As Object)
                SetStyle("HorizontalAlignment", value)
            End Set
        End Property

        Public Property VerticalAlignment As Object
            Get
                Return GetStyle("VerticalAlignment", -4107)
            End Get
            Set(value As Object)
                SetStyle("VerticalAlignment", value)
            End Set
        End Property

        ''' <summary>
        ''' The setter only records a style here. Excel actually merges the cells, which changes
        ''' MergeArea and keeps only the top-left value.
        ''' </summary>
        Public Property MergeCells As Object
            Get
                Return GetStyle("MergeCells", False)
            End Get
            Set(value As Object)
                SetStyle("MergeCells", value)
            End Set
        End Property

        Public Property Font As Font
            Get
                Return New Font With {._Owner = Me}
            End Get
            Set(value As Font)
            End Set
        End Property

        Public Property Interior As Interior
            Get
                Return New Interior With {._Owner = Me}
            End Get
            Set(value As Interior)
            End Set
        End Property

        Public Property Borders As Borders
            Get
                Return New Borders With {._Owner = Me}
            End Get
            Set(value As Borders)
            End Set
        End Property

        Public Property FormatConditions As FormatConditions
            Get
                Return New FormatConditions With {._Owner = Me}
            End Get
            Set(value As FormatConditions)
            End Set
        End Property

        ''' <summary>The first cell's validation, for this range's cells only, or a new one that Add
        ''' attaches to them.</summary>
        Public Property Validation As Validation
            Get
                Dim rule As Validation = _Sheet.GetCell(First.R1, First.C1)?.Validation
                Return If(rule Is Nothing, New Validation With {._Owner = Me}, rule.CopyFor(Me))
            End Get
            Set(value As Validation)
            End Set
        End Property

        Public Property Comment As Comment
            Get
                Return _Sheet.GetCell(First.R1, First.C1)?.Comment
            End Get
            Set(value As Comment)
            End Set
        End Property

        Public Function AddComment(Optional Text As Object = Nothing) As Comment
            Dim result As New Comment
            result.Text(Text)
            ' Any existing comment is replaced here, whereas Excel raises an error when AddComment
            ' is called on a cell that already has one.
            _Sheet.EnsureCell(First.R1, First.C1).Comment = result
            Return result
        End Function

        Public Sub ClearComments()
            For Each key As Long In _Sheet.KeysIn(_Areas, False)
                _Sheet.Grid(key).Comment = Nothing
            Next
        End Sub

        ''' <summary>
        ''' This does nothing in this stub, whereas Excel groups the rows or columns into an
        ''' outline, or groups pivot field items.
        ''' </summary>
        Public Function Group(Optional Start As Object = Nothing, Optional [End] As Object = Nothing, Optional [By] As Object = Nothing, Optional Periods As Object = Nothing) As Object
            Return True
        End Function
#End Region

    End Class

    ''' <summary>The settings of the last Find, which FindNext reuses.</summary>
    Friend Class FindSettings
        Friend What As String = ""
        Friend LookIn As Integer = XlFindLookIn.xlFormulas
        Friend LookAt As Integer = XlLookAt.xlPart
        Friend ByColumns As Boolean
        Friend Previous As Boolean
        Friend MatchCase As Boolean
    End Class

End Namespace
