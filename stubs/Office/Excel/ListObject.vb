' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the ListObject object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>A table: a header row, data rows (or one empty insert row) and an optional totals row.</summary>
    Public Class ListObject
        Friend _Sheet As Worksheet
        Friend _Area As Area
        Friend _Name As String
        ''' <summary>True while the table has no data rows: the row below the header is the insert row.</summary>
        Friend _IsEmpty As Boolean
        Friend _ShowTotals As Boolean
        Friend ReadOnly _TotalsCalculations As New Dictionary(Of String, XlTotalsCalculation)(StringComparer.OrdinalIgnoreCase)
        Friend _QueryTable As QueryTable
        Friend _SourceType As XlListObjectSourceType = XlListObjectSourceType.xlSrcRange
        Private _AutoFilter As AutoFilter
        Private _Sort As Sort

        Private Function Rows(first As Integer, last As Integer) As Range
            If last < first Then Return Nothing
            Return New Range(_Sheet, first, _Area.C1, last, _Area.C2)
        End Function

        Public Property Application As Application
            Get
                Return _Sheet.Application
            End Get
            Set(value As Application)
            End Set
        End Property

        Public Property Parent As Object
            Get
                Return _Sheet
            End Get
            Set(value As Object)
            End Set
        End Property

        ''' <summary>The table's name, unique in the workbook.</summary>
        Public Property Name As String
            Get
                Return _Name
            End Get
            Set(value As String)
                If String.IsNullOrEmpty(value) OrElse value.Contains(" ") OrElse ParseAreas(value, Nothing) IsNot Nothing Then Throw Fail("The name that you entered is not valid.")
                Dim other As ListObject = _Sheet.Workbook.FindTable(value)
                If (other IsNot Nothing AndAlso other IsNot Me) OrElse _Sheet.Workbook.FindName(value, Nothing) IsNot Nothing Then Throw Fail("A table cannot overlap a range that contains a PivotTable report, query results, protected cells or another table.")
                _Name = value
            End Set
        End Property

        Public Property DisplayName As String
            Get
                Return Name
            End Get
            Set(value As String)
                Name = value
            End Set
        End Property

        Public Property Range As Range
            Get
                Return Rows(_Area.R1, _Area.R2)
            End Get
            Set(value As Range)
            End Set
        End Property

        Public Property HeaderRowRange As Range
            Get
                Return Rows(_Area.R1, _Area.R1)
            End Get
            Set(value As Range)
            End Set
        End Property

        ''' <summary>The data rows; Nothing when the table has none.</summary>
        Public Property DataBodyRange As Range
            Get
                If _IsEmpty Then Return Nothing
                Return Rows(_Area.R1 + 1, _Area.R2 - If(_ShowTotals, 1, 0))
            End Get
            Set(value As Range)
            End Set
        End Property

        ''' <summary>The empty row of a table without data rows, else Nothing.</summary>
        Public Property InsertRowRange As Range
            Get
                If Not _IsEmpty Then Return Nothing
                Return Rows(_Area.R1 + 1, _Area.R1 + 1)
            End Get
            Set(value As Range)
            End Set
        End Property

        Public Property TotalsRowRange As Range
            Get
                If Not _ShowTotals Then Return Nothing
                Return Rows(_Area.R2, _Area.R2)
            End Get
            Set(value As Range)
            End Set
        End Property

        ''' <summary>Adds the totals row below the data (labelled "Total"), or removes it.</summary>
        Public Property ShowTotals As Boolean
            Get
                Return _ShowTotals
            End Get
            Set(value As Boolean)
                If value = _ShowTotals Then Return
                If value Then
                    _Area = New Area(_Area.R1, _Area.C1, _Area.R2 + 1, _Area.C2)
                    ' Only the "Total" label is written. Excel, when it turns the totals row on,
                    ' also puts a SUBTOTAL formula in the last column's totals cell.
                    _Sheet.SetContent(_Area.R2, _Area.C1, "Total", 0)
                Else
                    _Sheet.ClearArea({New Area(_Area.R2, _Area.C1, _Area.R2, _Area.C2)}, True, False)
                    _Area = New Area(_Area.R1, _Area.C1, _Area.R2 - 1, _Area.C2)
                End If
                _ShowTotals = value
            End Set
        End Property

        ''' <summary>
        ''' This is only a stored flag. Setting it False here leaves the header row in place, and
        ''' HeaderRowRange still returns the first row. In Excel, that setting hides the header row
        ''' and HeaderRowRange then gives Nothing.
        ''' </summary>
        Public Property ShowHeaders As Boolean = True

        Public Property ShowTableStyleColumnStripes As Boolean

        Public Property ShowTableStyleFirstColumn As Boolean

        Public Property ShowTableStyleLastColumn As Boolean

        Public Property ShowTableStyleRowStripes As Boolean = True

        Public Property TableStyle As Object = "TableStyleMedium2"

        Public Property ListColumns As ListColumns
            Get
                Return New ListColumns With {._Table = Me}
            End Get
            Set(value As ListColumns)
            End Set
        End Property

        Public Property ListRows As ListRows
            Get
                Return New ListRows With {._Table = Me}
            End Get
            Set(value As ListRows)
            End Set
        End Property

        Public Property AutoFilter As AutoFilter
            Get
                If _AutoFilter Is Nothing Then _AutoFilter = New AutoFilter(_Sheet, _Area) With {._Table = Me}
                Return _AutoFilter
            End Get
            Set(value As AutoFilter)
            End Set
        End Property

        ''' <summary>Sorts the data rows.</summary>
        Public Property Sort As Sort
            Get
                If _Sort Is Nothing Then _Sort = New Sort With {._Sheet = _Sheet, ._Table = Me}
                Return _Sort
            End Get
            Set(value As Sort)
            End Set
        End Property

        Public Property QueryTable As QueryTable
            Get
                Return _QueryTable
            End Get
            Set(value As QueryTable)
                _QueryTable = value
            End Set
        End Property

        Public Property SourceType As XlListObjectSourceType
            Get
                Return _SourceType
            End Get
            Set(value As XlListObjectSourceType)
                _SourceType = value
            End Set
        End Property

        ''' <summary>Makes the range (same header row) the table's range.</summary>
        Public Sub Resize(Range As Range)
            Dim a As Area = Range.First
            If a.R1 <> _Area.R1 OrElse a.Rows < 2 Then Throw Fail("Resize method of ListObject class failed")
            _Area = a
            _IsEmpty = False
            ListObjects.FixHeaders(Me)
        End Sub

        ''' <summary>Drops the query connection, keeping the data.</summary>
        Public Sub Unlink()
            _QueryTable = Nothing
            _SourceType = XlListObjectSourceType.xlSrcRange
        End Sub

        ''' <summary>Removes the table and clears its cells.</summary>
        Public Sub Delete()
            _Sheet.ClearArea({_Area}, True, True)
            _Sheet._ListObjects.Items.Remove(Me)
        End Sub
    End Class

End Namespace
