' Builds one Excel context from a cell, a table or a worksheet and derives the related
' application, workbook, worksheet, table, table geometry and the cell's row values on first read,
' caching each in its backing field. Zero, Nothing, or -1 for a checked but missing range mark
' what has been read, so which source filled a field depends on the order of reads. Assigning Cell
' clears the cell caches and keeps the table caches only when the new cell is in the same table,
' and the row values only when it is also on the same row. Formula and converter state is carried
' along for callers.
Option Explicit On
Option Strict On

Imports Microsoft.Office.Interop.Excel

Namespace SaveToDB
Friend Class ListObjectContext

#Region "Shared properties"

    Private _Application As Application
    Private _Workbook As Workbook
    Private _Worksheet As Worksheet
    Private _DbWorkbook As DbWorkbook
    ''' <summary>
    ''' Stored as an Integer rather than a Boolean so that zero can mean Excel has not been asked
    ''' yet.
    ''' </summary>
    Private _ScreenUpdating As Integer

#End Region

#Region "Close-related objects and properties"

    Private _Cell As Range
    Private _CellRow As Integer
    Private _CellColumn As Integer
    Private _CellColumnName As String

    ''' <summary>
    ''' Two-dimensional values of the table's cells on the current cell's row, filled by
    ''' ListObjectCellRowValues.
    ''' </summary>
    Private _ListObjectCellRowValues(,) As Object
    Private _ListObjectCellRowRange As Range

#End Region

#Region "Operation-related objects and properties"

    Private _DbListObject As DbListObject
    Private _ListObject As ListObject
    Private _ListObjectName As String
    Private _ListObjectRange As Range
    Private _ListObjectDataBodyRange As Range
    Private _ListObjectInsertRowRange As Range
    Private _ListObjectRangeRow As Integer
    Private _ListObjectRangeColumn As Integer
    Private _ListObjectDataBodyRangeRow As Integer
    Private _ListObjectInsertRowRangeRow As Integer

#End Region

    Private _HasExcelFormulas As Boolean
    ''' <summary>
    ''' Created with the context and never replaced, so every caller of FormulaValues fills and
    ''' reads this same instance.
    ''' </summary>
    Private _FormulaValues As New Dictionary(Of Integer, Tuple(Of Object, Boolean))
    Private _ValueConverter As dbValidationValueConverter

    '  Constructs a new ListObjectContext object based on an Excel table (a ListObjects collection member).
    Friend Sub New(ByVal lo As ListObject)
        ' Only the table is set; the application, worksheet, workbook and cell-free table data are
        ' derived from it on demand.
        _ListObject = lo
    End Sub

    '  Constructs a new ListObjectContext object based on a cell (a Range/Cell member).
    Friend Sub New(ByVal cell As Range)
        _Cell = cell
    End Sub

    '  Constructs a new ListObjectContext object based on a worksheet (a Worksheets collection member).
    Friend Sub New(ByVal ws As Worksheet)
        ' A worksheet-only context has no table, so ListObject stays Nothing and the table
        ' geometry properties cannot be read until Cell is assigned.
        _Worksheet = ws
    End Sub

    Friend Property Cell As Range
        Get
            Return _Cell
        End Get
        Set(value As Range)
            ' Column, column name and worksheet are cleared on every assignment because they may
            ' differ even within the same table and row; the Worksheet getter then re-derives the
            ' sheet from the new cell. The cached workbook, application and DbWorkbook are kept.
            _CellColumn = 0
            _CellColumnName = Nothing
            _Worksheet = Nothing
            ' A cell outside any table gives Nothing here, which sends the assignment down the
            ' branch that clears all table data.
            Dim lo As ListObject = value.ListObject
            Dim loName = If(lo Is Nothing, Nothing, lo.Name)

            ' Me.ListObjectName and Me.CellRow still describe the previous cell, because _Cell is
            ' replaced only at the end; moving that assignment earlier would make these
            ' comparisons always match the new cell.
            If _ListObject IsNot Nothing AndAlso
                    Me.ListObjectName = loName Then
                '  if the two have the same table name, you keep the row values - as long as the new cell is on the same row.
                If _ListObjectCellRowValues Is Nothing OrElse
                        Me.CellRow <> value.Row Then
                    _CellRow = 0
                    _ListObjectCellRowValues = Nothing
                    _ListObjectCellRowRange = Nothing
                End If
            Else
                '  there is no current table OR it has another name - delete everything.
                _CellRow = 0
                _ListObjectCellRowValues = Nothing
                _ListObjectCellRowRange = Nothing
                _DbListObject = Nothing
                _ListObject = lo
                _ListObjectName = loName
                _ListObjectRange = Nothing
                _ListObjectDataBodyRange = Nothing
                _ListObjectInsertRowRange = Nothing

                ' Zero forces each row and column getter to query Excel again for the new table.
                _ListObjectRangeRow = 0
                _ListObjectRangeColumn = 0
                _ListObjectDataBodyRangeRow = 0
                _ListObjectInsertRowRangeRow = 0
            End If
            _Cell = value
        End Set
    End Property


    Friend Property Application As Application
        Get
            ' Sources are tried in a fixed order; if none was given, the result stays Nothing and
            ' is retried on the next read.
            If _Application Is Nothing Then
                If _Cell IsNot Nothing Then
                    _Application = _Cell.Application
                ElseIf _Worksheet IsNot Nothing Then
                    _Application = _Worksheet.Application
                ElseIf _Workbook IsNot Nothing Then
                    _Application = _Workbook.Application
                ElseIf _ListObject IsNot Nothing Then
                    _Application = _ListObject.Application
                ElseIf _DbListObject IsNot Nothing Then
                    _Application = _DbListObject.Application
                End If
            End If
            Return _Application
        End Get
        Set(value As Application)
            _Application = value
        End Set
    End Property

    Friend Property Workbook As Workbook
        Get
            If _Workbook Is Nothing Then
                If _Worksheet IsNot Nothing Then
                    ' A Range's and a ListObject's Parent is their Worksheet, whose Parent is the
                    ' Workbook; the cell and table paths also fill _Worksheet as a side effect.
                    _Workbook = DirectCast(_Worksheet.Parent, Workbook)
                ElseIf _Cell IsNot Nothing Then
                    _Worksheet = DirectCast(_Cell.Parent, Worksheet)
                    _Workbook = DirectCast(_Worksheet.Parent, Workbook)
                ElseIf _ListObject IsNot Nothing Then
                    _Worksheet = DirectCast(_ListObject.Parent, Worksheet)
                    _Workbook = DirectCast(_Worksheet.Parent, Workbook)
                ElseIf _DbListObject IsNot Nothing Then
                    _Workbook = _DbListObject.Workbook
                End If
            End If
            Return _Workbook
        End Get
        Set(value As Workbook)
            _Workbook = value
        End Set
    End Property

    Friend Property Worksheet As Worksheet
        Get
            If _Worksheet Is Nothing Then
                If _Cell IsNot Nothing Then
                    _Worksheet = DirectCast(_Cell.Parent, Worksheet)
                ElseIf _ListObject IsNot Nothing Then
                    _Worksheet = DirectCast(_ListObject.Parent, Worksheet)
                ElseIf _DbListObject IsNot Nothing Then
                    _Worksheet = _DbListObject.Worksheet
                End If
            End If
            Return _Worksheet
        End Get
        Set(value As Worksheet)
            _Worksheet = value
        End Set
    End Property

    Friend Property ListObject As ListObject
        Get
            If _ListObject Is Nothing Then
                If _Cell IsNot Nothing Then
                    ' For a cell outside a table this stays Nothing and Excel is asked again on
                    ' every read.
                    _ListObject = _Cell.ListObject
                ElseIf _DbListObject IsNot Nothing Then
                    _ListObject = _DbListObject.ListObject
                End If
            End If
            Return _ListObject
        End Get
        Private Set(value As ListObject)
            _ListObject = value
        End Set
    End Property

    Friend Property DbListObject As DbListObject
        Get
            ' The lookup runs once per table; the Cell setter clears the cached value when the
            ' table changes.
            If _DbListObject Is Nothing AndAlso Me.ListObject IsNot Nothing Then
                _DbListObject = DbListObjects.GetDbListObject(Me.ListObject)
            End If
            Return _DbListObject
        End Get
        Private Set(value As DbListObject)
            _DbListObject = value
        End Set
    End Property

    Friend ReadOnly Property DbWorkbook As DbWorkbook
        Get
            If _DbWorkbook Is Nothing Then
                ' Not cleared by the Cell setter, so it keeps referring to the workbook first
                ' derived.
                _DbWorkbook = DbApplication.GetDbWorkbook(Me.Workbook)
            End If
            Return _DbWorkbook
        End Get
    End Property

#Region "Shared properties"

    Friend Property ScreenUpdating As Boolean
        '  The state is cached within the context: 0 - undefined, 1 - updating, 2 - not updating.
        Get
            Const UNDEFINED As Integer = 0
            If _ScreenUpdating = UNDEFINED Then
                ' When Excel rejects the read with a COMException, the state is taken as updating.
                Try
                    _ScreenUpdating = If(Me.Application.ScreenUpdating, 1, 2)
                Catch ex As Runtime.InteropServices.COMException
                    _ScreenUpdating = 1
                End Try
            End If
            Return _ScreenUpdating = 1
        End Get
        Set(value As Boolean)
            ' The getter may first query Excel; Excel is only written to when the requested state
            ' differs, and the cache is updated before the write.
            If Me.ScreenUpdating = value Then
                '  do nothing
            Else
                _ScreenUpdating = If(value, 1, 2)
                Me.Application.ScreenUpdating = value
            End If
        End Set
    End Property

#End Region

#Region "Close-related properties"

    Friend ReadOnly Property IsOneCell As Boolean
        Get
            ' A1 addresses such as "$B$5" hold neither ":" nor ","; a block like "$B$5:$C$6" or a
            ' multi-area "$B$5,$D$7" does.
            Return Me.Cell.Address(, , XlReferenceStyle.xlA1).IndexOfAny(
                {":"c, ","c}) < 0
        End Get
    End Property

    Friend ReadOnly Property IsOneMergedCell As Boolean
        Get
            ' True when the range is exactly the merge area of its top-left cell, e.g. a merged
            ' block $B$5:$C$6; a single unmerged cell also matches, because its merge area is
            ' itself.
            Return Me.Cell.Address(, , XlReferenceStyle.xlA1) =
                DirectCast(Me.Cell.Cells(1, 1), Range).MergeArea.Address(, , XlReferenceStyle.xlA1)
        End Get
    End Property

    Friend ReadOnly Property CellValue As Object
        Get
            ' For a multi-cell range Excel returns a two-dimensional array here, not a single
            ' value.
            Return Me.Cell.Value
        End Get
    End Property

    Friend ReadOnly Property CellFormula As Object
        Get
            Return Me.Cell.Formula
        End Get
    End Property

    Friend ReadOnly Property CellRow As Integer
        Get
            ' Excel rows start at 1, so zero is free to mark an unread value.
            If _CellRow = 0 Then
                If _Cell IsNot Nothing Then
                    _CellRow = _Cell.Row
                End If
            End If
            Return _CellRow
        End Get
    End Property

    Friend ReadOnly Property CellColumn As Integer
        Get
            If _CellColumn = 0 Then
                If _Cell IsNot Nothing Then
                    _CellColumn = _Cell.Column
                End If
            End If
            Return _CellColumn
        End Get
    End Property

    Friend ReadOnly Property ListObjectName As String
        Get
            If _ListObjectName Is Nothing Then
                If Me.ListObject IsNot Nothing Then
                    _ListObjectName = Me.ListObject.Name
                End If
            End If
            Return _ListObjectName
        End Get
    End Property

    Friend ReadOnly Property ListObjectRange As Range
        Get
            If _ListObjectRange Is Nothing Then
                ' Requires a table; with ListObject Nothing this getter cannot succeed, so callers
                ' must check ListObject first.
                _ListObjectRange = Me.ListObject.Range
            End If
            Return _ListObjectRange
        End Get
    End Property

    Friend ReadOnly Property ListObjectRangeRow As Integer
        Get
            If _ListObjectRangeRow = 0 Then
                _ListObjectRangeRow = Me.ListObjectRange.Row
            End If
            Return _ListObjectRangeRow
        End Get
    End Property
    Friend ReadOnly Property ListObjectRangeColumn As Integer
        Get
            If _ListObjectRangeColumn = 0 Then
                _ListObjectRangeColumn = Me.ListObjectRange.Column
            End If
            Return _ListObjectRangeColumn
        End Get
    End Property
    Friend ReadOnly Property ListObjectDataRow As Integer
        '  Returns the row of the first data body cell of the ListObject; if there is no data body range,
        '  it returns the row of the insert row range.
        Get
            ' For example, headers on row 3 with data from row 4 give 4; an empty table whose
            ' insert row is row 4 also gives 4; with neither range the result is -1.
            Return If(Me.ListObjectDataBodyRangeRow >
                            0, Me.ListObjectDataBodyRangeRow, Me.ListObjectInsertRowRangeRow)
        End Get
    End Property

    Friend ReadOnly Property ListObjectDataBodyRange As Range
        Get
            If _ListObjectDataBodyRange Is Nothing Then
                _ListObjectDataBodyRange = Me.ListObject.DataBodyRange
            End If
            Return _ListObjectDataBodyRange
        End Get
    End Property
    Friend ReadOnly Property ListObjectDataBodyRangeRow As Integer
        Get
            If _ListObjectDataBodyRangeRow = 0 Then
                If _ListObjectDataBodyRange Is Nothing Then
                    _ListObjectDataBodyRange = Me.ListObject.DataBodyRange
                End If
                ' -1 records "checked, no data body" so Excel is not queried again; the range
                ' found is shared with ListObjectDataBodyRange.
                _ListObjectDataBodyRangeRow =
                    If(_ListObjectDataBodyRange Is Nothing, -1, _ListObjectDataBodyRange.Row)
            End If
            Return _ListObjectDataBodyRangeRow
        End Get
    End Property
    '  Checks if the table has a DataBodyRange (a populated range).
    Friend ReadOnly Property ListObjectHasDataBodyRange As Boolean
        Get
            Return Me.ListObjectDataBodyRange IsNot Nothing
        End Get
    End Property

    Friend ReadOnly Property ListObjectInsertRowRange As Range
        Get
            If _ListObjectInsertRowRange Is Nothing Then
                _ListObjectInsertRowRange = Me.ListObject.InsertRowRange
            End If
            Return _ListObjectInsertRowRange
        End Get
    End Property
    Friend ReadOnly Property ListObjectInsertRowRangeRow As Integer
        Get
            If _ListObjectInsertRowRangeRow = 0 Then
                If _ListObjectInsertRowRange Is Nothing Then
                    _ListObjectInsertRowRange = Me.ListObject.InsertRowRange
                End If
                ' Same -1 convention as the data body row.
                _ListObjectInsertRowRangeRow =
                    If(_ListObjectInsertRowRange Is Nothing, -1, _ListObjectInsertRowRange.Row)
            End If
            Return _ListObjectInsertRowRangeRow
        End Get
    End Property


    Friend ReadOnly Property ListObjectCellRow As Integer
        Get
            ' One-based position among the data rows: cell row 7 with data starting at row 4 gives
            ' 4; the header row gives 0 and rows above it go negative.
            Return Me.CellRow - Me.ListObjectDataRow + 1
        End Get
    End Property
    Friend ReadOnly Property ListObjectCellColumn As Integer
        Get
            ' The table range includes the header but starts in the same column as the data, e.g.
            ' table at column C (3) and cell in E (5) give 3.
            Return Me.CellColumn - Me.ListObjectRangeColumn + 1
        End Get
    End Property
    Friend ReadOnly Property ListObjectCellColumnName As String
        Get
            If String.IsNullOrEmpty(_CellColumnName) Then
                ' ColumnNames is zero-based, hence the -1 below; a column past the known names
                ' returns Nothing without caching, so it is checked again on the next read.
                If Me.ListObjectCellColumn > Me.DbListObject.ColumnNames.Count Then
                    Return Nothing
                Else
                    _CellColumnName = Me.DbListObject.ColumnNames(Me.ListObjectCellColumn - 1)
                End If
            End If
            Return _CellColumnName
        End Get
    End Property

    Friend ReadOnly Property ListObjectCellRowRange As Range
        Get
            If _ListObjectCellRowRange Is Nothing Then
                ' Intersecting the table with the cell's whole row yields just the table's cells
                ' on that row, or Nothing when the row lies outside the table.
                _ListObjectCellRowRange = Me.Application.Intersect(
                                            Me.ListObjectRange,
                                            Me.Cell.EntireRow)
            End If
            Return _ListObjectCellRowRange
        End Get
    End Property

    Friend ReadOnly Property ListObjectCellRowValues() As Object(,)
        Get
            If _ListObjectCellRowValues Is Nothing Then
                Dim rng As Range = Me.ListObjectCellRowRange
                ' Nothing is returned without caching, so a later read after the cell changes can
                ' still fill the array.
                If rng Is Nothing Then
                    Return Nothing
                Else
                    _ListObjectCellRowValues = rng.GetRangeValueArray
                End If
            End If
            Return _ListObjectCellRowValues
        End Get
    End Property

#End Region

#Region "Operation Properties"
    ''' <summary>
    ''' Not derived from Excel; callers set and read it as part of an operation's state.
    ''' </summary>
    Public Property HasExcelFormulas As Boolean
        Get
            Return _HasExcelFormulas
        End Get
        Set(value As Boolean)
            _HasExcelFormulas = value
        End Set
    End Property

    Public ReadOnly Property FormulaValues As Dictionary(Of Integer, Tuple(Of Object, Boolean))
        Get
            ' Returns the same dictionary each time, so callers add to it in place rather than
            ' assigning a new one.
            Return _FormulaValues
        End Get
    End Property

    Public Property ValueConverter As dbValidationValueConverter
        Get
            Return _ValueConverter
        End Get
        Set(value As dbValidationValueConverter)
            _ValueConverter = value
        End Set
    End Property
#End Region
End Class
End Namespace
