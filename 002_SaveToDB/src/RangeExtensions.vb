Imports Microsoft.Office.Interop
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Reflection

Friend Module RangeExtensions
    ''' <summary>
    ''' Workaround for Excel issue when OData adds DateTime values to a ListObject.
    ''' </summary>
    ''' <param name="r">Excel range to read</param>
    ''' <returns>Array of values for a range.</returns>
    <Extension()> _
    Friend Function GetRangeValueArray(ByVal r As Excel.Range) As Object(,)
        Dim FetchOnce As Object


        ' Value is tried first, then Value2. If both fail, the caller still gets an array holding
        ' a single Nothing.
        Try
            ' There is a bug in Excel!
            ' The OData returns DateTime results that are not recognized by the .Value2 which returns a type of int (6).
            ' The workaround for this is to use the Value() property rather than the Value2() property.
            FetchOnce = r.Value(Missing.Value)

        Catch ex1 As System.Runtime.InteropServices.COMException
            Try
                FetchOnce = r.Value2
            Catch ex2 As System.Runtime.InteropServices.COMException
                Return {{Nothing}}
            End Try
        End Try

        ' A single cell returns a scalar, not an array. Wrapped values sit at index (0,0), whereas
        ' arrays from Excel start at (1,1).
        If FetchOnce IsNot Nothing AndAlso TypeOf FetchOnce Is Object(,) Then
            Return CType(FetchOnce, Object(,))
        Else
            Return {{FetchOnce}}
        End If
    End Function


    ''' <summary>
    ''' Return the PivotTable that intersects the range.
    ''' </summary>
    ''' <param name="r"></param>
    ''' <returns>Pivot Table to return...</returns>
    <Extension()> _
    Friend Function GetPivotTable(ByVal r As Excel.Range) As Excel.PivotTable
        Dim PivotTables As Excel.PivotTables
        PivotTables = CType(CType(r.Parent, Excel.Worksheet).PivotTables(), Excel.PivotTables)

        Dim app As Excel.Application

        app = Nothing
        ' The application is fetched once, and only if the sheet has pivot tables.
        For Each pt As Excel.PivotTable In PivotTables
            If app Is Nothing Then app = r.Application
            Try
                ' TableRange2 includes the page fields. A COMException skips that pivot table, and
                ' the first one that intersects wins.
                If app.Intersect(r, pt.TableRange2) IsNot Nothing Then Return pt
            Catch ex As COMException
            End Try
        Next pt
        Return Nothing
    End Function
End Module
