' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the PivotCache object, with the members the add-in calls.

Imports System.Data

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>A pivot cache: it keeps its source and places pivot tables, whose fields (and items)
    ''' come from the header row (and values) of a range source, or the columns (and rows) of an ODBC
    ''' query or a recordset.</summary>
    Public Class PivotCache
        Friend _Workbook As Workbook

        Public Property CommandText As Object

        Public Property CommandType As XlCmdType

        Private _Connection As Object

        ''' <summary>"ODBC;…" or "OLEDB;…", set as one text or as pieces and read as one text; it also sets QueryType.</summary>
        Public Property Connection As Object
            Get
                Return _Connection
            End Get
            Set(value As Object)
                _Connection = If(TypeOf value Is Array, String.Concat(CType(value, Array).Cast(Of Object)), value)
                If CStr(_Connection).StartsWith("ODBC;", StringComparison.OrdinalIgnoreCase) Then QueryType = XlQueryType.xlODBCQuery
                If CStr(_Connection).StartsWith("OLEDB;", StringComparison.OrdinalIgnoreCase) Then QueryType = XlQueryType.xlOLEDBQuery
            End Set
        End Property

        ''' <summary>Places a pivot table at the destination cell, with a field per column of the source,
        ''' and lists it in the sheet's PivotTables.</summary>
        Public Function CreatePivotTable(TableDestination As Object, Optional TableName As Object = Nothing, Optional ReadData As Object = Nothing, Optional DefaultVersion As Object = Nothing) As PivotTable
            Dim cell As Range = If(TypeOf TableDestination Is Range, CType(TableDestination, Range), CType(_Workbook._Application.Range(TableDestination), Range))
            Dim sheet As Worksheet = cell._Sheet
            Dim name As String = If(IsMissing(TableName), Nothing, CStr(TableName))
            If String.IsNullOrEmpty(name) Then name = "PivotTable" & (sheet._PivotTables.Count + 1)
            Dim result As New PivotTable With {._Sheet = sheet, .Name = name, .CacheIndex = Index, .TableRange1 = cell.Cells(1, 1), .TableRange2 = cell.Cells(1, 1)}
            Dim data As DataTable = Records(sheet)
            If data IsNot Nothing Then
                For Each column As DataColumn In data.Columns
                    result._Fields.Items.Add(New PivotField With {._Table = result, .Name = column.ColumnName, .SourceName = column.ColumnName})
                Next
                result.UpdateItems(data)
            End If
            sheet._PivotTables.Items.Add(result)
            Return result
        End Function

        ''' <summary>The source's rows under its field names: a recordset's fields and rows, a range's header
        ''' row and values, or what CommandText returns over an "ODBC;…" connection, run as
        ''' QueryTable.Refresh runs it; Nothing for other sources.</summary>
        Friend Function Records(sheet As Worksheet) As DataTable
            If Recordset IsNot Nothing Then
                Dim fields As List(Of String) = Recordset.Fields().Names
                Dim result As New DataTable
                result.Columns.AddRange(fields.Select(Function(f) New DataColumn(f, GetType(Object))).ToArray())
                For Each row As Object() In Recordset.Rows
                    result.Rows.Add(row.Select(Function(v) ToStored(v, "@")).ToArray())
                Next
                Return result
            End If
            If CStr(_Connection)?.StartsWith("ODBC;", StringComparison.OrdinalIgnoreCase) Then
                Dim result As DataTable = New QueryTable With {.Connection = _Connection, .CommandText = CommandText, .CommandType = CommandType}.Query()
                For Each row As DataRow In result.Rows
                    row.ItemArray = row.ItemArray.Select(Function(v) ToStored(v, "@")).ToArray()
                Next
                Return result
            End If
            Dim source As Range = SourceRange(sheet)
            If source Is Nothing Then Return Nothing
            Dim a As Area = source.First
            Dim table As New DataTable
            For c As Integer = a.C1 To a.C2
                table.Columns.Add(FormatText(source._Sheet.CellValue(a.R1, c, 0), "General"), GetType(Object))
            Next
            For r As Integer = a.R1 + 1 To a.R2
                Dim row As Integer = r
                table.Rows.Add(Enumerable.Range(a.C1, a.Columns).Select(Function(c) source._Sheet.CellValue(row, c, 0)).ToArray())
            Next
            Return table
        End Function

        ''' <summary>The source range: a range, an address, or a table's name standing for the whole table with its header row.</summary>
        Friend Function SourceRange(sheet As Worksheet) As Range
            If TypeOf SourceData Is Range Then Return CType(SourceData, Range)
            If Not TypeOf SourceData Is String Then Return Nothing
            Dim table As ListObject = _Workbook.FindTable(CStr(SourceData))
            If table IsNot Nothing Then Return table.Range
            Return sheet.Resolve(CStr(SourceData))
        End Function

        Public Property Index As Integer

        Public Property OLAP As Boolean

        Public Property QueryType As XlQueryType

        Public Property Recordset As Object

        Public Sub Refresh()
        End Sub

        Public Property SourceData As Object

        Public Property SourceType As XlPivotTableSourceType
    End Class

End Namespace
