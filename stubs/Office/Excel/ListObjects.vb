' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the ListObjects object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>The tables of a worksheet.</summary>
    Public Class ListObjects
        Implements IEnumerable

        Friend _Sheet As Worksheet

        Default Public ReadOnly Property _Default(Index As Object) As ListObject
            Get
                Return CType(ItemAt(Index), ListObject)
            End Get
        End Property

        ''' <summary>A table over a range (headers from its first row, or added above it for xlNo), or an
        ''' empty query table at Destination for an "ODBC;…"/"OLEDB;…" connection, filled by its Refresh.</summary>
        Public Function Add(Optional SourceType As XlListObjectSourceType = Nothing, Optional Source As Object = Nothing, Optional LinkSource As Object = Nothing, Optional XlListObjectHasHeaders As XlYesNoGuess = Nothing, Optional Destination As Object = Nothing) As ListObject
            ' xlSrcExternal takes the same path as xlSrcQuery in this stub: it gives an empty
            ' query table over Source as a connection, and the table then reports xlSrcQuery. In
            ' Excel, Source for xlSrcExternal is an array describing an external list on a server,
            ' not a database connection.
            If (SourceType = XlListObjectSourceType.xlSrcExternal OrElse SourceType = XlListObjectSourceType.xlSrcQuery) AndAlso (TypeOf Source Is String OrElse TypeOf Source Is Array) Then
                Dim cell As Range = CType(Destination, Range)
                Dim lo As ListObject = Create(_Sheet, New Area(cell.Row, cell.Column, cell.Row + 1, cell.Column), False, Nothing)
                lo._IsEmpty = True
                lo._SourceType = XlListObjectSourceType.xlSrcQuery
                lo._QueryTable = New QueryTable With {._Table = lo, .Connection = Source}
                Return lo
            End If
            Dim range As Range = If(TypeOf Source Is Range, CType(Source, Range), CType(_Sheet.Application.Selection, Range))
            If range.Count = 1 Then range = range.CurrentRegion
            Dim a As Area = range.First
            Dim headers As Boolean = XlListObjectHasHeaders = XlYesNoGuess.xlYes
            If XlListObjectHasHeaders = XlYesNoGuess.xlGuess Then
                headers = Enumerable.Range(a.C1, a.Columns).All(Function(c) TypeOf _Sheet.CellValue(a.R1, c, 0) Is String)
            End If
            If Not headers Then
                _Sheet.Shift(New Area(a.R1, a.C1, a.R1, a.C2), True, True)
                a = New Area(a.R1, a.C1, a.R2 + 1, a.C2)
            End If
            Dim result As ListObject = Create(_Sheet, New Area(a.R1, a.C1, Math.Max(a.R2, a.R1 + 1), a.C2), True, Nothing)
            result._IsEmpty = a.Rows = 1
            Return result
        End Function

        ''' <summary>Places a table; it may not overlap another one.</summary>
        Friend Function Create(sheet As Worksheet, a As Area, fixHeaders As Boolean, name As String) As ListObject
            For Each other As ListObject In Items
                If other._Area.Intersects(a) Then Throw Fail("A table can't overlap another table.")
            Next
            Dim result As New ListObject With {._Sheet = sheet, ._Area = a, ._Name = If(name, sheet.Workbook.UniqueTableName(Nothing))}
            Items.Add(result)
            If fixHeaders Then ListObjects.FixHeaders(result)
            Return result
        End Function

        ''' <summary>Header cells become unique texts: "Column3" for an empty one, "Name2" for a repeat.</summary>
        Friend Shared Sub FixHeaders(lo As ListObject)
            Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For c As Integer = lo._Area.C1 To lo._Area.C2
                Dim text As String = FormatText(lo._Sheet.CellValue(lo._Area.R1, c, 0), "General")
                If text = "" Then text = "Column" & (c - lo._Area.C1 + 1)
                Dim unique As String = text
                Dim i As Integer = 2
                Do While seen.Contains(unique)
                    unique = text & i
                    i += 1
                Loop
                seen.Add(unique)
                Dim cell As Cell = lo._Sheet.EnsureCell(lo._Area.R1, c)
                cell.Formula = Nothing
                cell.Value = unique
            Next
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Public ReadOnly Property Item(Index As Object) As ListObject
            Get
                Return CType(ItemAt(Index), ListObject)
            End Get
        End Property

        Friend ReadOnly Items As New List(Of Object)

        Friend Function ItemAt(index As Object) As Object
            Return FindItem(Items, index)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return New ArrayList(Items).GetEnumerator()
        End Function
    End Class

End Namespace
