' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the Sort object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>A sort of a sheet's range or of a table's data rows: a stable sort of whole rows (formulas
    ''' moving with them) by the sort fields, in Excel's order (numbers, text, logicals, errors; empty cells last).</summary>
    Public Class Sort
        Friend _Sheet As Worksheet
        Friend _Table As ListObject
        Private _Range As Range
        Private ReadOnly _SortFields As New SortFields

        Public Property Header As XlYesNoGuess = XlYesNoGuess.xlGuess

        Public Property MatchCase As Boolean

        Public Property Orientation As XlSortOrientation = XlSortOrientation.xlSortColumns

        Public Property SortMethod As XlSortMethod = XlSortMethod.xlPinYin

        Public Sub SetRange(Rng As Range)
            _Range = Rng
        End Sub

        Public Property SortFields As SortFields
            Get
                Return _SortFields
            End Get
            Set(value As SortFields)
            End Set
        End Property

        Public Sub Apply()
            Dim a As Area
            If _Table IsNot Nothing Then
                If _Table.DataBodyRange Is Nothing Then Return
                a = _Table.DataBodyRange.First
            Else
                If _Range Is Nothing Then Throw Fail("The sort reference is not valid.")
                a = _Range.First
                ' Only xlYes drops the first row of the range here, so xlGuess is sorted as data;
                ' Excel instead decides for itself whether the first row is a header.
                If Header = XlYesNoGuess.xlYes Then a = New Area(a.R1 + 1, a.C1, a.R2, a.C2)
            End If
            If a.R2 < a.R1 Then Return
            Dim sheet As Worksheet = If(_Table?._Sheet, _Range._Sheet)
            ' Rows are always reordered top to bottom by cell values: Orientation, SortMethod and
            ' each field's SortOn and DataOption are ignored here. In Excel, xlSortRows sorts
            ' columns left to right, and a field can sort on cell color, font color or icon.
            Dim rows As List(Of Integer) = Enumerable.Range(a.R1, a.Rows).ToList()
            Dim fields As List(Of SortField) = _SortFields.Items.Cast(Of SortField).ToList()
            Dim ordered As List(Of Integer) = rows.OrderBy(Function(r) r, Comparer(Of Integer).Create(
                Function(x, y)
                    For Each f As SortField In fields
                        Dim c As Integer = f.Key.Column
                        Dim vx As Object = sheet.CellValue(x, c, 0), vy As Object = sheet.CellValue(y, c, 0)
                        If vx Is Nothing OrElse vy Is Nothing Then
                            If vx IsNot Nothing Then Return -1
                            If vy IsNot Nothing Then Return 1
                            Continue For
                        End If
                        Dim result As Integer = CompareValues(vx, vy, MatchCase)
                        If result <> 0 Then Return If(f.Order = XlSortOrder.xlDescending, -result, result)
                    Next
                    Return 0
                End Function)).ToList()
            Dim copies As New Dictionary(Of Long, Cell)
            For i As Integer = 0 To ordered.Count - 1
                For c As Integer = a.C1 To a.C2
                    Dim source As Cell = sheet.GetCell(ordered(i), c)
                    If source Is Nothing Then Continue For
                    If source.Formula IsNot Nothing Then source.Formula = FromR1C1(ToR1C1(source.Formula, ordered(i), c), a.R1 + i, c)
                    copies(CLng(a.R1 + i) * KeyBase + c) = source
                Next
            Next
            For Each key As Long In sheet.KeysIn(a, False)
                sheet.Grid.Remove(key)
            Next
            For Each pair As KeyValuePair(Of Long, Cell) In copies
                sheet.Grid(pair.Key) = pair.Value
            Next
            sheet.Changed(New Range(sheet, {a}))
        End Sub
    End Class

End Namespace
