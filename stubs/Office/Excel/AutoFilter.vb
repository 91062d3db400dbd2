' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the AutoFilter object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>The filter of a table or a sheet range: rows below the header that fail a field's
    ''' criteria are hidden.</summary>
    Public Class AutoFilter
        Friend _Sheet As Worksheet
        Friend _Area As Area
        Friend _Table As ListObject
        Private ReadOnly _Filters As New Filters

        Friend Sub New(sheet As Worksheet, a As Area)
            _Sheet = sheet
            _Area = a
        End Sub

        Private ReadOnly Property Area As Area
            Get
                Return If(_Table Is Nothing, _Area, _Table._Area)
            End Get
        End Property

        ''' <summary>One filter per column of the range.</summary>
        Public Property Filters As Filters
            Get
                Do While _Filters.Items.Count < Area.Columns
                    _Filters.Items.Add(New Filter)
                Loop
                Return _Filters
            End Get
            Set(value As Filters)
            End Set
        End Property

        Public Sub ApplyFilter()
            Dim a As Area = Area
            Dim active As List(Of Filter) = Filters.Items.Cast(Of Filter).ToList()
            For r As Integer = a.R1 + 1 To a.R2
                Dim shown As Boolean = True
                For i As Integer = 0 To Math.Min(active.Count, a.Columns) - 1
                    If active(i).On AndAlso Not active(i).Matches(_Sheet.CellValue(r, a.C1 + i, 0)) Then shown = False
                Next
                _Sheet.SetLineStyle(r, True, "Hidden", If(shown, Nothing, CObj(True)))
            Next
        End Sub

        Public Sub ShowAllData()
            For Each f As Filter In Filters
                f.On = False
            Next
            Dim a As Area = Area
            For r As Integer = a.R1 + 1 To a.R2
                _Sheet.SetLineStyle(r, True, "Hidden", Nothing)
            Next
        End Sub
    End Class

End Namespace
