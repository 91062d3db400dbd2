' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the PivotCache object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>A pivot cache: it keeps its source and places pivot tables, whose fields (and items)
    ''' come from the header row (and values) of a range source.</summary>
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

        ''' <summary>Places a pivot table at the destination cell and lists it in the sheet's PivotTables.</summary>
        Public Function CreatePivotTable(TableDestination As Object, Optional TableName As Object = Nothing, Optional ReadData As Object = Nothing, Optional DefaultVersion As Object = Nothing) As PivotTable
            Dim cell As Range = If(TypeOf TableDestination Is Range, CType(TableDestination, Range), CType(_Workbook._Application.Range(TableDestination), Range))
            Dim sheet As Worksheet = cell._Sheet
            Dim name As String = If(IsMissing(TableName), Nothing, CStr(TableName))
            If String.IsNullOrEmpty(name) Then name = "PivotTable" & (sheet._PivotTables.Count + 1)
            Dim result As New PivotTable With {._Sheet = sheet, .Name = name, .CacheIndex = Index, .TableRange1 = cell.Cells(1, 1), .TableRange2 = cell.Cells(1, 1)}
            Dim source As Range = If(TypeOf SourceData Is Range, CType(SourceData, Range), If(TypeOf SourceData Is String, sheet.Resolve(CStr(SourceData)), Nothing))
            If source IsNot Nothing Then
                Dim a As Area = source.First
                For column As Integer = a.C1 To a.C2
                    Dim c As Integer = column
                    Dim field As New PivotField With {._Table = result, .Name = FormatText(source._Sheet.CellValue(a.R1, c, 0), "General")}
                    field.SourceName = field.Name
                    For Each text As String In Enumerable.Range(a.R1 + 1, Math.Max(0, a.Rows - 1)).Select(Function(r) FormatText(source._Sheet.CellValue(r, c, 0), "General")).Distinct()
                        CType(field.PivotItems(), PivotItems).Add(text)
                    Next
                    result._Fields.Items.Add(field)
                Next
            End If
            sheet._PivotTables.Items.Add(result)
            Return result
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
