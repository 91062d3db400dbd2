Imports Microsoft.Office.Interop
Imports System.Runtime.CompilerServices
Imports System.Globalization
Imports System.Reflection

Friend Module ListObjectExtensions
    <Extension()> _
    Friend Function DebugName(ByVal lo As Excel.ListObject) As String
        Dim ws As Excel.Worksheet
        ws = lo.Parent

        Return String.Format(CultureInfo.InvariantCulture, "ListObject({0}, {1}, {2})", _
                             CType(ws.Parent, Excel.Workbook).Name, _
                             ws.Name, _
                             lo.Name)
    End Function

    ''' <summary>
    ''' Create a range object that automatically adjusts when replacing the contents of te range.
    ''' </summary>
    ''' <param name="lo">A ListObject on which Excel find range of.</param>
    ''' <returns>Header and data range</returns>
    <Extension()> _
    Friend Function HeaderRowAndDataBodyRange(ByVal lo As Excel.ListObject) As Excel.Range
        Dim headerRowRange As Excel.Range
        Dim dataBodyRange As Excel.Range
        Dim unionRange As Excel.Range

        headerRowRange = lo.HeaderRowRange
        dataBodyRange = lo.DataBodyRange

        ' A table with no data rows has no DataBodyRange, so only the header row is returned.
        If dataBodyRange Is Nothing Then
            'If the header row is the only range, then do not combine it
            unionRange = headerRowRange

        ElseIf lo.ShowTotals Then
            unionRange = lo.Application.Union(headerRowRange, dataBodyRange)
        Else
            unionRange = lo.Range
        End If
        Return unionRange
    End Function


    <Extension()> _
    Friend Function HeaderArray(ByVal lo As Excel.ListObject) As Object(,)
        Dim headerRowRange As Excel.Range

        headerRowRange = lo.HeaderRowRange

        ' HeaderRowRange is Nothing when the table's header row is hidden. The column names are
        ' then read from ListColumns.
        If headerRowRange IsNot Nothing Then
            ' The header row exists
            Dim fetchOnce = headerRowRange.Value(Missing.Value)
            Dim result(,) As Object
            ' A one-column table returns a single value. ReDim result(1, 1) gives bounds 0 to 1,
            ' so the value sits at (1,1) like in Excel's 1-based arrays, and row and column 0 stay
            ' empty.
            If TypeOf (fetchOnce) Is Object(,) Then
                result = CType(fetchOnce, Object(,))
            Else
                ReDim result(1, 1)
                result(1, 1) = fetchOnce
            End If
            Return result
        End If

        ' No header row range, so get the column names
        Dim columns As Excel.ListColumns

        columns = lo.ListColumns

        Dim length As Integer = columns.Count
        ' The bounds are 0 to 1 and 0 to length. Only row 1, columns 1 to length, are filled,
        ' matching the header range layout.
        Dim headerNames(1, length) As Object
        Dim i As Integer

        For i = 1 To length
            headerNames(1, i) = columns(i).Name
        Next i

        Return headerNames
    End Function

    <Extension()> _
    Friend Function HeaderList(ByVal lo As Excel.ListObject) As IList(Of String)
        Dim a As Object(,) = HeaderArray(lo)
        Dim result As New List(Of String)

        ' GetUpperBound(1) equals the column count in both array forms, since index 0 is unused.
        For i = 1 To a.GetUpperBound(1)
            result.Add(CStr(a(1, i)))
        Next

        Return result
    End Function

    <Extension()> _
    Friend Function HeaderSet(ByVal lo As Excel.ListObject) As ISet(Of String)
        Dim a As Object(,) = HeaderArray(lo)
        Dim result As New HashSet(Of String)

        ' Header names that differ only in case stay distinct here, unlike in GetColumnNumbers.
        For i = 1 To a.GetUpperBound(1)
            result.Add(CStr(a(1, i)))
        Next

        Return result
    End Function

    ''' <summary>
    ''' Detect whether a certain column in a table is a formula column.
    ''' Checks if the first data row contains a formula.
    ''' </summary>
    ''' <param name="lo">ListObject to check for formula columns</param>
    ''' <returns>List of columns that are formulas</returns>
    <Extension()> _
    Friend Function GetFormulaColumnSet(ByVal lo As Excel.ListObject) As ISet(Of String)
        Dim b As Excel.Range = lo.DataBodyRange
        Dim result As New HashSet(Of String)

        If b Is Nothing Then Return result

        ' Only the first data row is checked. A column with a formula only further down is not
        ' counted.
        Dim firstRow As Excel.Range = b.Rows(1)
        Dim i As Integer

        i = 0
        ' i counts cells left to right, so it matches the ListColumns index.
        For Each c As Excel.Range In firstRow
            'This is faster than c.HasFormula 
            i += 1
            Dim a As Object = c.FormulaR1C1
            ' FormulaR1C1 of a constant is its value without a leading "=", so only formulas pass.
            If a IsNot Nothing AndAlso TypeOf (a) Is String AndAlso CStr(a).StartsWith("=", StringComparison.Ordinal) Then
                result.Add(lo.ListColumns(i).Name)
            End If
        Next

        Return result
    End Function

    <Extension()> _
    Friend Function DbHeaderSet(ByVal lo As Excel.ListObject) As ISet(Of String)
        Dim ws As Excel.Worksheet = lo.Parent
        Dim firstOffset As Integer = lo.Range.Column - 1
        ' This is the row just below the table's first row, which is the first data row when the
        ' header is shown. Example: a table starting at C5 checks row 6, and column i maps to
        ' sheet column 2 + i.
        Dim rowAbove As Integer = lo.Range.Row + 1

        Dim b As Object(,) = HeaderArray(lo)
        Dim result As New HashSet(Of String)

        For i As Integer = 1 To b.GetUpperBound(1)
            ' Columns whose cell in that row does not start with "=" are kept.
            If Left(CStr(ws.Cells(rowAbove, firstOffset + i).FormulaR1C1), 1) <> "=" Then
                result.Add(CStr(b(1, i)))
            End If
        Next

        Return result
    End Function

    <Extension()> _
    Friend Function GetColumnNumbers(ByVal lo As Excel.ListObject) As IDictionary(Of String, Integer)
        ' Lookup ignores case. If two headers differ only in case, the later column wins.
        Dim namesToColumn As New Dictionary(Of String, Integer)(StringComparer.CurrentCultureIgnoreCase)
        Dim a As Object(,) = HeaderArray(lo)

        For i As Integer = 1 To a.GetUpperBound(1)
            namesToColumn(CStr(a(1, i))) = i
        Next i

        Return namesToColumn
    End Function

    ' Gets a dictionary for possible field names to corresponding column number.
    <Extension()> _
    Friend Function GetColumnNumbersForFields(ByVal lo As Excel.ListObject) As IDictionary(Of String, Integer)
        Dim namesToColumn As New Dictionary(Of String, Integer)(StringComparer.CurrentCultureIgnoreCase)
        Dim a As Object(,) = HeaderArray(lo)

        For i As Integer = 1 To a.GetUpperBound(1)
            namesToColumn(CStr(a(1, i))) = i
            ' The name without spaces is added too. If it equals another header, the later column
            ' wins.
            namesToColumn(CStr(a(1, i)).Replace(" ", "")) = i ' As in [Date Entered] => [DateEntered]
        Next i

        Return namesToColumn
    End Function

    <Extension()> _
    Friend Function ColumnName(ByVal lo As Excel.ListObject, ByVal cell As Excel.Range) As String
        ' Example: for a table starting in column C (3) and a cell in column E (5), 5 - 3 + 1 = 3
        ' gives the third column. Cells left or right of the table give Nothing.
        Dim offset As Integer = cell.Column - lo.Range.Column + 1

        If offset > 0 AndAlso offset <= lo.ListColumns.Count Then
            Return lo.ListColumns(offset).Name
        Else
            Return Nothing
        End If
    End Function

    <Extension()> _
    Friend Function HasRowNumbers(ByVal lo As Excel.ListObject) As Boolean
        ' Query tables report row numbers themselves. Other tables count as numbered only when the
        ' first column is named "_RowNum".
        If lo.SourceType = Excel.XlListObjectSourceType.xlSrcQuery Then
            Return lo.QueryTable.RowNumbers
        End If

        Return (lo.ListColumns(1).Name = "_RowNum")
    End Function

    <Extension()> _
    Friend Function HasQueryTable(ByVal lo As Excel.ListObject) As Boolean
        Return (lo.SourceType = Excel.XlListObjectSourceType.xlSrcQuery)
    End Function

    <Extension()> _
    Friend Function HasDatabaseQueryTable(ByVal lo As Excel.ListObject) As Boolean
        If lo.SourceType <> Excel.XlListObjectSourceType.xlSrcQuery Then Return False

        ' This is the same rule as for pivot tables: only OLE DB and ODBC queries count.
        Select Case lo.QueryTable.QueryType
            Case Excel.XlQueryType.xlOLEDBQuery, Excel.XlQueryType.xlODBCQuery
                ' Microsoft Query/ADO or SQL/ODBC
                Return True

            Case Else
                Return False
        End Select
    End Function
End Module
