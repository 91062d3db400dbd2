Imports Microsoft.Office.Interop
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Globalization

Friend Module PivotTableExtensions
    <Extension()> _
    Friend Function DebugName(ByVal pt As Excel.PivotTable) As String
        Dim ws As Excel.Worksheet
        ' A pivot table's parent is its worksheet, whose parent is the workbook.
        ws = pt.Parent

        Return String.Format(CultureInfo.InvariantCulture, "ListObject({0}, {1}, {2})", _
                             CType(ws.Parent, Excel.Workbook).Name, _
                             ws.Name, _
                             pt.Name)
    End Function

    <Extension()> _
    Friend Function HasQueryTable(ByVal pt As Excel.PivotTable) As Boolean
        ' This is true for every external source, not only database queries.
        Return (pt.PivotCache.SourceType = Excel.XlPivotTableSourceType.xlExternal)
    End Function

    <Extension()> _
    Friend Function HasDatabaseQueryTable(ByVal pt As Excel.PivotTable) As Boolean
        Dim PivotCache As Excel.PivotCache = pt.PivotCache

        If PivotCache.SourceType <> Excel.XlPivotTableSourceType.xlExternal Then Return False

        ' Only ODBC and OLE DB queries count as database sources.
        Select Case PivotCache.QueryType
            Case Excel.XlQueryType.xlODBCQuery, Excel.XlQueryType.xlOLEDBQuery
                ' Microsoft Query/ADO or SQL/ODBC
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Returns the underlying ListObject of a pivot table that is based on a range in the workbook.
    ''' </summary>
    ''' <param name="pt"></param>
    ''' <returns>Underlying ListObject of the Pivot Table.</returns>
    <Extension()> _
    Friend Function BaseListObject(ByVal pt As Excel.PivotTable) As Excel.ListObject

        If pt Is Nothing Then Return Nothing

        Dim PivotCache As Excel.PivotCache
        ' Reading PivotCache can throw COMException. That case is treated as having no base table.
        Try
            PivotCache = pt.PivotCache
        Catch ex As COMException
            Return Nothing
        End Try

        ' If the data source type is not based on an Excel ListObject or an Excel Worksheet
        If PivotCache.SourceType <> Excel.XlPivotTableSourceType.xlDatabase Then Return Nothing

        Dim source As String = CStr(PivotCache.SourceData)

        ' A source containing '!' or ':' after the first character is a sheet address rather than
        ' a name, so no table is looked up for it.
        If source.IndexOfAny("!:".ToCharArray) > 0 Then
            ' Failed to find active ListObject
            Return Nothing
        End If

        Dim app As Excel.Application = pt.Application


        Dim sourceRange As Excel.Range = Nothing
        Try
            ' The name is resolved through the application. A name that does not resolve throws
            ' COMException and gives Nothing.
            sourceRange = app.Range(source)
        Catch ex As COMException
            Return Nothing
        End Try

        ' The result is Nothing when the source range is not part of a table.
        Return sourceRange.ListObject

    End Function
End Module
