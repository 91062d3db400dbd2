' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the Worksheet object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>A worksheet: its cell grid, row and column formats, tables, sheet-level names,
    ''' pivot tables and selection. Insert and delete move cells, tables and names together.</summary>
    Public MustInherit Class _Worksheet
        Friend _Workbook As Workbook
        Friend _Name As String
        Friend _Visible As XlSheetVisibility = XlSheetVisibility.xlSheetVisible
        Friend ReadOnly Grid As New Dictionary(Of Long, Cell)
        Friend ReadOnly RowStyles As New Dictionary(Of Integer, Dictionary(Of String, Object))
        Friend ReadOnly ColumnStyles As New Dictionary(Of Integer, Dictionary(Of String, Object))
        Friend ReadOnly _ListObjects As New ListObjects
        Friend ReadOnly _PivotTables As New PivotTables
        Friend ReadOnly FormatConditionList As New List(Of FormatCondition)
        Friend _AutoFilter As AutoFilter
        Friend _Selection As Range
        Friend _ActiveCell As Range
        Private ReadOnly _Sort As New Sort
        Private ReadOnly _PageSetup As New PageSetup
        Private ReadOnly _Shapes As New Shapes

        Friend ReadOnly Property Sheet As Worksheet
            Get
                Return DirectCast(Me, Worksheet)
            End Get
        End Property

        Friend ReadOnly Property Workbook As Workbook
            Get
                Return _Workbook
            End Get
        End Property

#Region "Sheet"
        ''' <summary>
        ''' Setting this property, or any other property of the sheet with an empty setter, is
        ''' accepted and dropped, while in Excel these properties are read-only.
        ''' </summary>
        Public Property Application As Application
            Get
                Return _Workbook.Application
            End Get
            Set(value As Application)
            End Set
        End Property

        Public Property Parent As Object
            Get
                Return _Workbook
            End Get
            Set(value As Object)
            End Set
        End Property

        Public ReadOnly Property [Type] As XlSheetType
            Get
                Return XlSheetType.xlWorksheet
            End Get
        End Property

        Public ReadOnly Property Index As Integer
            Get
                Return _Workbook.SheetList.IndexOf(Sheet) + 1
            End Get
        End Property

        ''' <summary>Renames the sheet; names must be unique, at most 31 characters, without : \ / ? * [ ].</summary>
        Public Property Name As String
            Get
                Return _Name
            End Get
            Set(value As String)
                ' Only empty names, names over 31 characters and names with : \ / ? * [ ] are
                ' refused; Excel also refuses a name that begins or ends with an apostrophe, and
                ' the reserved name History.
                If String.IsNullOrEmpty(value) OrElse value.Length > 31 OrElse value.IndexOfAny(":\/?*[]".ToCharArray()) >= 0 Then Throw Fail("You typed an invalid name for a sheet or chart.")
                Dim other As Worksheet = _Workbook.FindSheet(value)
                If other IsNot Nothing AndAlso other IsNot Me Then Throw Fail("That name is already taken. Try a different one.")
                _Name = value
            End Set
        End Property

        ''' <summary>Hides or shows the sheet; the last visible sheet cannot be hidden.</summary>
        Public Property Visible As XlSheetVisibility
            Get
                Return _Visible
            End Get
            Set(value As XlSheetVisibility)
                If value <> XlSheetVisibility.xlSheetVisible AndAlso _Visible = XlSheetVisibility.xlSheetVisible Then
                    If Not _Workbook.SheetList.Any(Function(s) s IsNot Me AndAlso s._Visible = XlSheetVisibility.xlSheetVisible) Then Throw Fail("Unable to set the Visible property of the Worksheet class")
                    _Visible = value
                    If _Workbook._ActiveSheet Is Me Then _Workbook.SheetList.First(Function(s) s._Visible = XlSheetVisibility.xlSheetVisible).Activate()
                Else
                    _Visible = value
                End If
            End Set
        End Property

        ''' <summary>Makes the sheet (and its workbook) active, raising SheetDeactivate and SheetActivate.</summary>
        Public Sub Activate()
            If _Visible <> XlSheetVisibility.xlSheetVisible Then Throw Fail("Activate method of Worksheet class failed")
            If Application.ActiveWorkbook IsNot _Workbook Then _Workbook.Activate()
            Dim old As Worksheet = _Workbook._ActiveSheet
            If old Is Me Then Return
            _Workbook._ActiveSheet = Sheet
            If old IsNot Nothing Then Application.OnSheetDeactivate(old)
            Application.OnSheetActivate(Sheet)
        End Sub

        Public Sub [Select](Optional Replace As Object = Nothing)
            ' Replace is ignored and the sheet only becomes active, while in Excel False adds the
            ' sheet to the group of selected sheets.
            Activate()
        End Sub

        ''' <summary>Removes the sheet; its names turn to #REF!. The last visible sheet cannot go.</summary>
        Public Sub Delete()
            ' No confirmation is asked, while Excel asks before it deletes a sheet with content
            ' unless DisplayAlerts is False.
            Dim wb As Workbook = _Workbook
            If _Visible = XlSheetVisibility.xlSheetVisible AndAlso Not wb.SheetList.Any(Function(s) s IsNot Me AndAlso s._Visible = XlSheetVisibility.xlSheetVisible) Then Throw Fail("Delete method of Worksheet class failed")
            Dim wasActive As Boolean = wb._ActiveSheet Is Me
            If wasActive Then Application.OnSheetDeactivate(Sheet)
            wb.SheetList.Remove(Sheet)
            ' Only names are updated, so formulas on other sheets that refer to this one keep
            ' their text, whereas Excel rewrites those references to #REF!.
            For Each n As Name In wb.NameList.ToList()
                If n._Scope Is Me Then
                    wb.NameList.Remove(n)
                ElseIf n._Sheet Is Me Then
                    n.MakeInvalid()
                End If
            Next
            If wasActive Then
                wb._ActiveSheet = wb.SheetList.First(Function(s) s._Visible = XlSheetVisibility.xlSheetVisible)
                Application.OnSheetActivate(wb._ActiveSheet)
            End If
        End Sub

        ''' <summary>Copies the sheet (tables with their queries) before or after another one, or into a new workbook, and activates the copy.</summary>
        Public Sub Copy(Optional Before As Object = Nothing, Optional After As Object = Nothing)
            Dim target As Workbook
            Dim position As Integer
            If Not IsMissing(Before) Then
                target = CType(Before, Worksheet)._Workbook
                position = CType(Before, Worksheet).Index - 1
            ElseIf Not IsMissing(After) Then
                target = CType(After, Worksheet)._Workbook
                position = CType(After, Worksheet).Index
            Else
                target = Application.Workbooks.NewWorkbook(Nothing, 0)
                position = 0
            End If
            Dim copy As Worksheet = target.CreateSheet(target.UniqueSheetName(_Name), position)
            For Each pair As KeyValuePair(Of Long, Cell) In Grid
                copy.Grid(pair.Key) = pair.Value.Clone()
            Next
            For Each pair As KeyValuePair(Of Integer, Dictionary(Of String, Object)) In RowStyles
                copy.RowStyles(pair.Key) = New Dictionary(Of String, Object)(pair.Value)
            Next
            For Each pair As KeyValuePair(Of Integer, Dictionary(Of String, Object)) In ColumnStyles
                copy.ColumnStyles(pair.Key) = New Dictionary(Of String, Object)(pair.Value)
            Next
            ' Conditional formats, the sheet's filter, page setup and shapes are not copied, while
            ' Excel copies them with the sheet.
            copy._Visible = _Visible
            For Each lo As ListObject In _ListObjects
                Dim tableCopy As ListObject = copy._ListObjects.Create(copy, lo._Area, Nothing, target.UniqueTableName(lo._Name))
                tableCopy._IsEmpty = lo._IsEmpty
                tableCopy._ShowTotals = lo._ShowTotals
                Dim qt As QueryTable = lo._QueryTable
                If qt IsNot Nothing Then
                    tableCopy._SourceType = lo._SourceType
                    tableCopy._QueryTable = New QueryTable With {._Table = tableCopy, .Connection = qt.Connection, .CommandText = qt.CommandText, .CommandType = qt.CommandType, .RowNumbers = qt.RowNumbers}
                End If
            Next
            For Each n As Name In _Workbook.NameList.Where(Function(x) x._Scope Is Me).ToList()
                target.NameList.Add(New Name With {._Workbook = target, ._Scope = copy, ._Name = n._Name, ._Sheet = If(n._Sheet Is Me, copy, n._Sheet), ._Areas = n._Areas, ._Formula = n._Formula})
            Next
            copy.Activate()
        End Sub
#End Region

#Region "Ranges"
        Public Property Cells As Range
            Get
                Return New Range(Sheet, 1, 1, MaxRow, MaxColumn)
            End Get
            Set(value As Range)
            End Set
        End Property

        Public Property Rows As Range
            Get
                Return New Range(Sheet, {New Area(1, 1, MaxRow, MaxColumn)}, 1)
            End Get
            Set(value As Range)
            End Set
        End Property

        Public Property Columns As Range
            Get
                Return New Range(Sheet, {New Area(1, 1, MaxRow, MaxColumn)}, 2)
            End Get
            Set(value As Range)
            End Set
        End Property

        ''' <summary>An address ("A1", "A1:B2", "A1,C3", "Sheet!A1"), a name, a table name, a table column
        ''' ("Table[Column]"), =INDIRECT("…") of one of these, or the box of two cells.</summary>
        Public ReadOnly Property Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
            Get
                Dim first As Range = If(TypeOf Cell1 Is Range, CType(Cell1, Range), Resolve(CStr(Cell1)))
                If first Is Nothing Then Throw Fail("Method 'Range' of object '_Worksheet' failed")
                If IsMissing(Cell2) Then Return first
                Dim second As Range = If(TypeOf Cell2 Is Range, CType(Cell2, Range), Resolve(CStr(Cell2)))
                If second Is Nothing Then Throw Fail("Method 'Range' of object '_Worksheet' failed")
                Dim a As Area = first.First, b As Area = second.First
                Return New Range(first._Sheet, Math.Min(a.R1, b.R1), Math.Min(a.C1, b.C1), Math.Max(a.R2, b.R2), Math.Max(a.C2, b.C2))
            End Get
        End Property

        ''' <summary>The box of all cells that hold something, or A1.</summary>
        Public Property UsedRange As Range
            Get
                If Grid.Count = 0 Then Return New Range(Sheet, 1, 1, 1, 1)
                Dim r1 As Integer = MaxRow, c1 As Integer = MaxColumn, r2 As Integer = 1, c2 As Integer = 1
                For Each key As Long In Grid.Keys
                    Dim r As Integer = CInt(key \ KeyBase), c As Integer = CInt(key Mod KeyBase)
                    r1 = Math.Min(r1, r) : r2 = Math.Max(r2, r) : c1 = Math.Min(c1, c) : c2 = Math.Max(c2, c)
                Next
                Return New Range(Sheet, r1, c1, r2, c2)
            End Get
            Set(value As Range)
            End Set
        End Property

        Friend Function Resolve(text As String) As Range
            If String.IsNullOrEmpty(text) Then Return Nothing
            Dim sheetName As String = Nothing
            Dim areas As List(Of Area) = ParseAreas(text, sheetName)
            ' An address that names another sheet gives a range on that sheet, while Excel's
            ' Worksheet.Range fails when the address names a sheet other than its own.
            Dim target As Worksheet = If(sheetName Is Nothing, Sheet, _Workbook.FindSheet(sheetName))
            If target Is Nothing Then Return Nothing
            If areas IsNot Nothing Then Return New Range(target, areas)
            Dim n As Name = _Workbook.FindName(text.TrimStart("="c), Sheet)
            If n IsNot Nothing Then Return n.Target
            ' =INDIRECT("reference"), and a table column as Table[Column].
            Dim reference As Global.System.Text.RegularExpressions.Match = Global.System.Text.RegularExpressions.Regex.Match(text.TrimStart("="c), "^INDIRECT\(""(.+)""\)$|^([^\[]+)\[([^\]]+)\]$", Global.System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            If reference.Groups(1).Success Then Return Resolve(reference.Groups(1).Value)
            For Each ws As Worksheet In _Workbook.SheetList
                For Each lo As ListObject In ws._ListObjects
                    If String.Equals(lo._Name, text, StringComparison.OrdinalIgnoreCase) Then Return If(lo.DataBodyRange, lo.HeaderRowRange)
                    If String.Equals(lo._Name, reference.Groups(2).Value, StringComparison.OrdinalIgnoreCase) Then Return CType(lo.ListColumns(reference.Groups(3).Value), ListColumn).DataBodyRange
                Next
            Next
            Return Nothing
        End Function
#End Region

#Region "Collections"
        Public Property ListObjects As ListObjects
            Get
                _ListObjects._Sheet = Sheet
                Return _ListObjects
            End Get
            Set(value As ListObjects)
            End Set
        End Property

        Public Property Names As Names
            Get
                Return New Names With {._Workbook = _Workbook, ._Scope = Sheet}
            End Get
            Set(value As Names)
            End Set
        End Property

        Public Function PivotTables(Optional Index As Object = Nothing) As Object
            If IsMissing(Index) Then Return _PivotTables
            Return _PivotTables.Item(Index)
        End Function

        Public Property PageSetup As PageSetup
            Get
                Return _PageSetup
            End Get
            Set(value As PageSetup)
            End Set
        End Property

        Public Property Shapes As Shapes
            Get
                Return _Shapes
            End Get
            Set(value As Shapes)
            End Set
        End Property

        Public Property Sort As Sort
            Get
                _Sort._Sheet = Sheet
                Return _Sort
            End Get
            Set(value As Sort)
            End Set
        End Property

        ''' <summary>Shows the rows the sheet's filter hides.</summary>
        Public Sub ShowAllData()
            ' With no filter applied this does nothing, whereas Excel's ShowAllData raises an
            ' error when the sheet is not in filter mode.
            If _AutoFilter IsNot Nothing Then _AutoFilter.ShowAllData()
            For Each lo As ListObject In _ListObjects
                lo.AutoFilter.ShowAllData()
            Next
        End Sub
#End Region

#Region "Cells"
        Friend Function GetCell(r As Integer, c As Integer) As Cell
            Dim result As Cell = Nothing
            Grid.TryGetValue(r * KeyBase + c, result)
            Return result
        End Function

        Friend Function EnsureCell(r As Integer, c As Integer) As Cell
            Dim result As Cell = GetCell(r, c)
            If result Is Nothing Then
                result = New Cell
                Grid(r * KeyBase + c) = result
            End If
            Return result
        End Function

        Private Sub Prune(r As Integer, c As Integer)
            Dim item As Cell = GetCell(r, c)
            If item IsNot Nothing AndAlso item.IsUnused Then Grid.Remove(r * KeyBase + c)
        End Sub

        Friend Function CellValue(r As Integer, c As Integer, depth As Integer) As Object
            Dim item As Cell = GetCell(r, c)
            If item Is Nothing Then Return Nothing
            If item.Formula IsNot Nothing Then Return FromStored(Evaluate(item.Formula, Sheet, depth, r, c))
            Return FromStored(item.Value)
        End Function

        Friend Function CellFormula(r As Integer, c As Integer, r1c1 As Boolean) As Object
            Dim item As Cell = GetCell(r, c)
            If item Is Nothing Then Return ""
            If item.Formula IsNot Nothing Then Return If(r1c1, ToR1C1(item.Formula, r, c), item.Formula)
            Return ConstantText(item.Value)
        End Function

        ''' <summary>Stores a value, or a formula for text starting with "=" (kind 2: written in R1C1).</summary>
        Friend Sub SetContent(r As Integer, c As Integer, value As Object, kind As Integer)
            Dim item As Cell = EnsureCell(r, c)
            Dim format As String = CStr(StyleOf(r, c, "NumberFormat"))
            Dim text As String = TryCast(value, String)
            If text IsNot Nothing AndAlso text.Length > 1 AndAlso text.StartsWith("=", StringComparison.Ordinal) AndAlso format <> "@" Then
                item.Formula = If(kind = 2, FromR1C1(text, r, c), text)
                item.Value = Nothing
            Else
                item.Formula = Nothing
                item.Value = ToStored(value, format)
                If TypeOf item.Value Is Date AndAlso (format Is Nothing OrElse format = "General") Then item.Styles("NumberFormat") = DateFormat(CDate(item.Value))
            End If
            If item.IsBlank Then
                Prune(r, c)
            Else
                For Each lo As ListObject In _ListObjects
                    If lo._IsEmpty AndAlso lo._Area.Contains(r, c) AndAlso r > lo._Area.R1 Then lo._IsEmpty = False
                Next
            End If
        End Sub

        Friend Sub Changed(target As Range)
            Application.OnSheetChange(Sheet, target)
        End Sub

        Friend Sub SelectRange(target As Range, active As Range)
            _Selection = target
            _ActiveCell = active
            Application.OnSheetSelectionChange(Sheet, target)
        End Sub

        ''' <summary>The keys of the stored cells inside the areas, in row order.</summary>
        Friend Function KeysIn(areas As IEnumerable(Of Area), nonBlankOnly As Boolean) As List(Of Long)
            Dim result As New List(Of Long)
            For Each pair As KeyValuePair(Of Long, Cell) In Grid
                If nonBlankOnly AndAlso pair.Value.IsBlank Then Continue For
                Dim r As Integer = CInt(pair.Key \ KeyBase), c As Integer = CInt(pair.Key Mod KeyBase)
                If areas.Any(Function(a) a.Contains(r, c)) Then result.Add(pair.Key)
            Next
            result.Sort()
            Return result
        End Function

        Friend Function KeysIn(a As Area, nonBlankOnly As Boolean) As List(Of Long)
            Return KeysIn({a}, nonBlankOnly)
        End Function

        Friend Sub ClearArea(areas As IEnumerable(Of Area), contents As Boolean, formats As Boolean)
            For Each key As Long In KeysIn(areas, False)
                Dim item As Cell = Grid(key)
                If contents Then
                    item.Value = Nothing
                    item.Formula = Nothing
                End If
                If formats Then
                    item.Styles.Clear()
                    item.Validation = Nothing
                    item.Comment = Nothing
                End If
                If item.IsUnused Then Grid.Remove(key)
            Next
            ' Clearing formats removes the conditional formats that lie within the cleared cells.
            If formats Then FormatConditionList.RemoveAll(Function(fc) areas.Any(Function(a) a.Intersects(fc._Area) AndAlso a.Intersection(fc._Area).Equals(fc._Area)))
        End Sub
#End Region

#Region "Formats"
        ''' <summary>A cell's format: its own, else its row's, else its column's.</summary>
        Friend Function StyleOf(r As Integer, c As Integer, key As String) As Object
            Dim result As Object = Nothing
            Dim item As Cell = GetCell(r, c)
            If item IsNot Nothing AndAlso item.Styles.TryGetValue(key, result) Then Return result
            Dim line As Dictionary(Of String, Object) = Nothing
            If RowStyles.TryGetValue(r, line) AndAlso line.TryGetValue(key, result) Then Return result
            If ColumnStyles.TryGetValue(c, line) AndAlso line.TryGetValue(key, result) Then Return result
            Return Nothing
        End Function

        Friend Sub SetStyle(areas As IEnumerable(Of Area), key As String, value As Object)
            For Each a As Area In areas
                If a.EntireColumns OrElse a.EntireRows Then
                    For i As Integer = If(a.EntireRows, a.R1, a.C1) To If(a.EntireRows, a.R2, a.C2)
                        SetLineStyle(i, a.EntireRows, key, value)
                    Next
                    For Each k As Long In KeysIn(a, False)
                        Grid(k).Styles.Remove(key)
                        If Grid(k).IsUnused Then Grid.Remove(k)
                    Next
                Else
                    For r As Integer = a.R1 To a.R2
                        For c As Integer = a.C1 To a.C2
                            If value Is Nothing Then
                                GetCell(r, c)?.Styles.Remove(key)
                                Prune(r, c)
                            Else
                                EnsureCell(r, c).Styles(key) = value
                            End If
                        Next
                    Next
                End If
            Next
        End Sub

        Friend Function LineStyle(index As Integer, isRow As Boolean, key As String) As Object
            Dim line As Dictionary(Of String, Object) = Nothing
            Dim result As Object = Nothing
            If If(isRow, RowStyles, ColumnStyles).TryGetValue(index, line) AndAlso line.TryGetValue(key, result) Then Return result
            Return Nothing
        End Function

        Friend Sub SetLineStyle(index As Integer, isRow As Boolean, key As String, value As Object)
            Dim lines As Dictionary(Of Integer, Dictionary(Of String, Object)) = If(isRow, RowStyles, ColumnStyles)
            Dim line As Dictionary(Of String, Object) = Nothing
            If Not lines.TryGetValue(index, line) Then
                If value Is Nothing Then Return
                line = New Dictionary(Of String, Object)
                lines(index) = line
            End If
            If value Is Nothing Then line.Remove(key) Else line(key) = value
            If line.Count = 0 Then lines.Remove(index)
        End Sub

        Friend Function IsHidden(index As Integer, isRow As Boolean) As Boolean
            Return LineStyle(index, isRow, "Hidden") IsNot Nothing
        End Function

        ''' <summary>The runs of rows (or columns) from first to last that are not hidden, as R1..R2.</summary>
        Friend Function VisibleRuns(first As Integer, last As Integer, isRow As Boolean) As List(Of Area)
            Dim hidden As List(Of Integer) = If(isRow, RowStyles, ColumnStyles).Keys.Where(Function(i) i >= first AndAlso i <= last AndAlso IsHidden(i, isRow)).OrderBy(Function(i) i).ToList()
            hidden.Add(last + 1)
            Dim result As New List(Of Area)
            Dim start As Integer = first
            For Each h As Integer In hidden
                If h > start Then result.Add(New Area(start, 1, h - 1, 1))
                start = h + 1
            Next
            Return result
        End Function
#End Region

#Region "Insert and delete"
        ''' <summary>Inserts or deletes the cells of an area, shifting the cells beside it down/up (byRows)
        ''' or right/left, and moving or resizing the formulas' references, the tables (but keep), names,
        ''' filters and format conditions. A table left with its header only gets an empty insert row.</summary>
        Friend Sub Shift(a As Area, byRows As Boolean, insert As Boolean, Optional keep As ListObject = Nothing)
            Dim moved As New Dictionary(Of Long, Cell)
            For Each pair As KeyValuePair(Of Long, Cell) In Grid
                Dim r As Integer = CInt(pair.Key \ KeyBase), c As Integer = CInt(pair.Key Mod KeyBase)
                If If(byRows, c < a.C1 OrElse c > a.C2, r < a.R1 OrElse r > a.R2) Then
                    moved(pair.Key) = pair.Value
                    Continue For
                End If
                Dim x As Integer = MoveIndex(If(byRows, r, c), If(byRows, a.R1, a.C1), If(byRows, a.Rows, a.Columns), insert, If(byRows, MaxRow, MaxColumn))
                If x > 0 Then moved(If(byRows, x * KeyBase + c, r * KeyBase + x)) = pair.Value
            Next
            Grid.Clear()
            For Each pair As KeyValuePair(Of Long, Cell) In moved
                Grid.Add(pair.Key, pair.Value)
                If pair.Value.Formula IsNot Nothing Then pair.Value.Formula = MoveReferences(pair.Value.Formula, a, byRows, insert)
            Next
            If If(byRows, a.EntireRows, a.EntireColumns) Then
                Dim lines As Dictionary(Of Integer, Dictionary(Of String, Object)) = If(byRows, RowStyles, ColumnStyles)
                Dim copy As New Dictionary(Of Integer, Dictionary(Of String, Object))(lines)
                lines.Clear()
                For Each pair As KeyValuePair(Of Integer, Dictionary(Of String, Object)) In copy
                    Dim x As Integer = MoveIndex(pair.Key, If(byRows, a.R1, a.C1), If(byRows, a.Rows, a.Columns), insert, If(byRows, MaxRow, MaxColumn))
                    If x > 0 Then lines(x) = pair.Value
                Next
            End If
            For Each lo As ListObject In _ListObjects.Items.Cast(Of ListObject).ToList()
                If lo Is keep Then Continue For
                ' A table that lies only partly beside the shifted cells stays where it is, while
                ' Excel refuses an insert or delete that would shift part of a table.
                If Not MoveArea(lo._Area, a, byRows, insert, lo._Area) Then
                    _ListObjects.Items.Remove(lo)
                ElseIf lo._Area.Rows < 2 Then
                    Shift(New Area(lo._Area.R1 + 1, lo._Area.C1, lo._Area.R1 + 1, lo._Area.C2), True, True, lo)
                    lo._Area = New Area(lo._Area.R1, lo._Area.C1, lo._Area.R1 + 1, lo._Area.C2)
                    lo._IsEmpty = True
                End If
            Next
            For Each n As Name In _Workbook.NameList
                If n._Sheet IsNot Me OrElse n._Areas Is Nothing Then Continue For
                Dim areas As New List(Of Area)
                For Each b As Area In n._Areas
                    Dim result As Area
                    If Not MoveArea(b, a, byRows, insert, result) Then
                        n.MakeInvalid()
                        Exit For
                    End If
                    areas.Add(result)
                Next
                If n._Areas IsNot Nothing Then n._Areas = areas
            Next
            For Each fc As FormatCondition In FormatConditionList.ToList()
                If Not MoveArea(fc._Area, a, byRows, insert, fc._Area) Then FormatConditionList.Remove(fc)
            Next
            If _AutoFilter IsNot Nothing AndAlso Not MoveArea(_AutoFilter._Area, a, byRows, insert, _AutoFilter._Area) Then _AutoFilter = Nothing
        End Sub

        ''' <summary>Where an index goes; 0 when deleted or pushed off the sheet.</summary>
        Private Shared Function MoveIndex(x As Integer, start As Integer, count As Integer, insert As Boolean, limit As Integer) As Integer
            If x < start Then Return x
            ' Cells pushed past the last row or column are dropped without notice, while Excel
            ' refuses an insert that would shift nonblank cells off the worksheet.
            If insert Then Return If(x + count > limit, 0, x + count)
            If x < start + count Then Return 0
            Return x - count
        End Function

        ''' <summary>Moves or resizes an area for an insert or delete; an area only partly beside the
        ''' shifted cells stays. False when the area is deleted.</summary>
        Friend Shared Function MoveArea(b As Area, a As Area, byRows As Boolean, insert As Boolean, ByRef result As Area) As Boolean
            result = b
            Dim whole As Boolean = If(byRows, a.EntireRows, a.EntireColumns)
            If Not whole AndAlso If(byRows, b.C1 < a.C1 OrElse b.C2 > a.C2, b.R1 < a.R1 OrElse b.R2 > a.R2) Then Return True
            Dim p As Integer = If(byRows, a.R1, a.C1), n As Integer = If(byRows, a.Rows, a.Columns), q As Integer = p + n - 1
            Dim b1 As Integer = If(byRows, b.R1, b.C1), b2 As Integer = If(byRows, b.R2, b.C2), limit As Integer = If(byRows, MaxRow, MaxColumn)
            Dim n1 As Integer, n2 As Integer
            If insert Then
                n1 = Math.Min(limit, If(b1 >= p, b1 + n, b1))
                n2 = Math.Min(limit, If(b2 >= p, b2 + n, b2))
            Else
                n1 = If(b1 < p, b1, If(b1 > q, b1 - n, p))
                n2 = If(b2 > q, b2 - n, If(b2 < p, b2, p - 1))
                If n2 < n1 Then Return False
            End If
            result = If(byRows, New Area(n1, b.C1, n2, b.C2), New Area(b.R1, n1, b.R2, n2))
            Return True
        End Function
#End Region

    End Class

    Public Class Worksheet
        Inherits _Worksheet
    End Class

End Namespace
