' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the ListColumn object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>A column of a table; its name is the header cell.</summary>
    Public Class ListColumn
        Friend _Table As ListObject
        Friend _Index As Integer

        Private ReadOnly Property SheetColumn As Integer
            Get
                Return _Table._Area.C1 + _Index - 1
            End Get
        End Property

        Public Property DataBodyRange As Range
            Get
                Dim body As Range = _Table.DataBodyRange
                If body Is Nothing Then Return Nothing
                Return New Range(_Table._Sheet, body.First.R1, SheetColumn, body.First.R2, SheetColumn)
            End Get
            Set(value As Range)
            End Set
        End Property

        Public Property Index As Integer
            Get
                Return _Index
            End Get
            Set(value As Integer)
            End Set
        End Property

        ''' <summary>The header text; setting it rewrites the header cell.</summary>
        Public Property Name As String
            Get
                Return FormatText(_Table._Sheet.CellValue(_Table._Area.R1, SheetColumn, 0), "General")
            End Get
            Set(value As String)
                Dim cell As Cell = _Table._Sheet.EnsureCell(_Table._Area.R1, SheetColumn)
                cell.Formula = Nothing
                cell.Value = value
                ListObjects.FixHeaders(_Table)
            End Set
        End Property

        Public Property Range As Range
            Get
                Return New Range(_Table._Sheet, _Table._Area.R1, SheetColumn, _Table._Area.R2, SheetColumn)
            End Get
            Set(value As Range)
            End Set
        End Property

        ''' <summary>The calculation of the column's totals cell, kept by the table under the column's name.</summary>
        Public Property TotalsCalculation As XlTotalsCalculation
            Get
                Dim result As XlTotalsCalculation
                _Table._TotalsCalculations.TryGetValue(Name, result)
                Return result
            End Get
            Set(value As XlTotalsCalculation)
                _Table._TotalsCalculations(Name) = value
            End Set
        End Property
    End Class

End Namespace
