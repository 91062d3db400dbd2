' Stand-in for Excel's primary interop assembly: Excel's .xlsx reader and writer behind Workbooks.Open,
' Workbooks.Add(template), Workbook.Save and SaveAs (through the ClosedXML package).

Imports System.Runtime.InteropServices
Imports ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>Keeps sheets (with visibility), values, formulas, number formats, hidden rows and columns,
    ''' column widths, tables (a query table's connection, command and row numbers as a custom document
    ''' property, where Excel keeps its connection parts) and names.</summary>
    Friend Module WorkbookFile

        Private Const QueryTableKey As String = "QueryTable "

        Friend Sub Save(wb As Workbook, file As String)
            Using book As New XLWorkbook()
                For Each sheet As Worksheet In wb.SheetList
                    Dim xs As IXLWorksheet = book.Worksheets.Add(sheet.Name)
                    xs.Visibility = If(sheet._Visible = XlSheetVisibility.xlSheetVisible, XLWorksheetVisibility.Visible, If(sheet._Visible = XlSheetVisibility.xlSheetVeryHidden, XLWorksheetVisibility.VeryHidden, XLWorksheetVisibility.Hidden))
                    For Each pair As KeyValuePair(Of Long, Cell) In sheet.Grid
                        Dim target As IXLCell = xs.Cell(CInt(pair.Key \ KeyBase), CInt(pair.Key Mod KeyBase))
                        Dim item As Cell = pair.Value
                        Dim format As Object = Nothing
                        ' Only the number format is written out of each cell's styles, so its
                        ' other styles, its validation and its comment are lost on save, while
                        ' Excel saves them all.
                        If item.Styles.TryGetValue("NumberFormat", format) AndAlso CStr(format) <> "General" Then target.Style.NumberFormat.Format = CStr(format)
                        If item.Formula IsNot Nothing Then
                            target.FormulaA1 = item.Formula.Substring(1)
                        ElseIf TypeOf item.Value Is String Then
                            target.SetValue(CStr(item.Value))
                            target.DataType = XLDataType.Text
                        ElseIf TypeOf item.Value Is Double Then
                            target.SetValue(CDbl(item.Value))
                        ElseIf TypeOf item.Value Is Boolean Then
                            target.SetValue(CBool(item.Value))
                        ElseIf TypeOf item.Value Is Date Then
                            target.SetValue(CDate(item.Value))
                        ElseIf TypeOf item.Value Is ErrorWrapper Then
                            ' Every error value is written as the formula NA(), so an error such
                            ' as #DIV/0! or #REF! comes back as #N/A, whereas Excel keeps each
                            ' error as it is.
                            target.FormulaA1 = "NA()"
                        End If
                    Next
                    For Each pair As KeyValuePair(Of Integer, Dictionary(Of String, Object)) In sheet.RowStyles
                        If pair.Value.ContainsKey("Hidden") Then xs.Row(pair.Key).Hide()
                    Next
                    For Each pair As KeyValuePair(Of Integer, Dictionary(Of String, Object)) In sheet.ColumnStyles
                        If pair.Value.ContainsKey("Hidden") Then xs.Column(pair.Key).Hide()
                        If pair.Value.ContainsKey("ColumnWidth") Then xs.Column(pair.Key).Width = CDbl(pair.Value("ColumnWidth"))
                    Next
                    For Each lo As ListObject In sheet._ListObjects
                        Dim table As IXLTable = xs.Range(lo._Area.R1, lo._Area.C1, lo._Area.R2, lo._Area.C2).CreateTable(lo._Name)
                        table.ShowTotalsRow = lo._ShowTotals
                        Dim qt As QueryTable = lo._QueryTable
                        If qt IsNot Nothing Then book.CustomProperties.Add(QueryTableKey & lo._Name, String.Join(vbLf, CStr(qt.Connection), CInt(qt.CommandType), qt.RowNumbers, String.Concat(If(TryCast(qt.CommandText, Array), {qt.CommandText}).Cast(Of Object))))
                    Next
                Next
                For Each n As Name In wb.NameList
                    ' Names without areas, such as names turned to #REF! or names holding a
                    ' formula, are not saved here, while Excel saves every defined name.
                    If n._Areas Is Nothing Then Continue For
                    Dim address As String = CStr(n.RefersTo).Substring(1)
                    If n._Scope Is Nothing Then
                        book.NamedRanges.Add(n._Name, address)
                    Else
                        book.Worksheet(n._Scope.Name).NamedRanges.Add(n._Name, address)
                    End If
                Next
                book.SaveAs(file)
            End Using
        End Sub

        Friend Sub Load(wb As Workbook, file As String)
            Using book As New XLWorkbook(file)
                For Each xs As IXLWorksheet In book.Worksheets
                    Dim sheet As Worksheet = wb.CreateSheet(xs.Name, wb.SheetList.Count)
                    sheet._Visible = If(xs.Visibility = XLWorksheetVisibility.Visible, XlSheetVisibility.xlSheetVisible, If(xs.Visibility = XLWorksheetVisibility.VeryHidden, XlSheetVisibility.xlSheetVeryHidden, XlSheetVisibility.xlSheetHidden))
                    For Each source As IXLCell In xs.CellsUsed()
                        Dim item As Cell = sheet.EnsureCell(source.Address.RowNumber, source.Address.ColumnNumber)
                        Dim format As String = source.Style.NumberFormat.Format
                        If Not String.IsNullOrEmpty(format) AndAlso format <> "General" Then item.Styles("NumberFormat") = format
                        If source.HasFormula Then
                            item.Formula = "=" & source.FormulaA1
                            Continue For
                        End If
                        Select Case source.DataType
                            Case XLDataType.Text : item.Value = ToStored(source.GetString(), "@")
                            Case XLDataType.Boolean : item.Value = source.GetBoolean()
                            Case XLDataType.DateTime : item.Value = source.GetDateTime()
                            Case XLDataType.TimeSpan : item.Value = source.GetTimeSpan().TotalDays
                            Case Else : item.Value = source.GetDouble()
                        End Select
                        If TypeOf item.Value Is Date AndAlso Not item.Styles.ContainsKey("NumberFormat") Then item.Styles("NumberFormat") = DateFormat(CDate(item.Value))
                        If item.IsUnused Then sheet.Grid.Remove(source.Address.RowNumber * KeyBase + source.Address.ColumnNumber)
                    Next
                    For Each row As IXLRow In xs.Rows()
                        If row.IsHidden Then sheet.SetLineStyle(row.RowNumber(), True, "Hidden", True)
                    Next
                    For Each column As IXLColumn In xs.Columns()
                        If column.IsHidden Then sheet.SetLineStyle(column.ColumnNumber(), False, "Hidden", True)
                    Next
                    For Each table As IXLTable In xs.Tables
                        Dim first As IXLAddress = table.RangeAddress.FirstAddress, last As IXLAddress = table.RangeAddress.LastAddress
                        Dim lo As ListObject = sheet._ListObjects.Create(sheet, New Area(first.RowNumber, first.ColumnNumber, last.RowNumber, last.ColumnNumber), False, table.Name)
                        lo._ShowTotals = table.ShowTotalsRow
                        lo._IsEmpty = lo._Area.Rows = 2 AndAlso sheet.KeysIn(New Area(first.RowNumber + 1, first.ColumnNumber, first.RowNumber + 1, last.ColumnNumber), True).Count = 0
                        Dim query As IXLCustomProperty = book.CustomProperties.FirstOrDefault(Function(p) p.Name = QueryTableKey & table.Name)
                        If query IsNot Nothing Then
                            Dim parts As String() = CStr(query.Value).Split({CChar(vbLf)}, 4)
                            lo._SourceType = XlListObjectSourceType.xlSrcQuery
                            lo._QueryTable = New QueryTable With {._Table = lo, .Connection = parts(0), .CommandType = CType(CInt(parts(1)), XlCmdType), .RowNumbers = CBool(parts(2)), .CommandText = parts(3)}
                        End If
                    Next
                Next
                For Each named As IXLNamedRange In book.NamedRanges
                    wb.NameList.Add(MakeName(wb, Nothing, named))
                Next
                For Each xs As IXLWorksheet In book.Worksheets
                    For Each named As IXLNamedRange In xs.NamedRanges
                        wb.NameList.Add(MakeName(wb, wb.FindSheet(xs.Name), named))
                    Next
                Next
            End Using
        End Sub

        Private Function MakeName(wb As Workbook, scope As Worksheet, named As IXLNamedRange) As Name
            Dim result As New Name With {._Workbook = wb, ._Scope = scope, ._Name = named.Name}
            result.RefersTo = "=" & String.Join(",", named.Ranges.Select(Function(r) r.RangeAddress.ToStringFixed(ClosedXML.Excel.XLReferenceStyle.A1, True)))
            Return result
        End Function

    End Module

End Namespace
