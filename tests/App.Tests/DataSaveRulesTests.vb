Imports Galtario.WebData

''' <summary>
''' The CSV rules of the export: quoting, the Tab separator, invariant values, and arrays indexed
''' (field, row) as the loader returns them.
''' </summary>
Public Class DataSaveRulesTests

    <Theory>
    <InlineData(";", ";")>
    <InlineData("Tab", vbTab)>
    Public Sub CsvQuotesValuesHoldingTheSeparatorAQuoteOrALineBreak(separator As String, character As String)
        Dim rows(,) As Object = {{"a", "b" & vbLf & "c"}, {"x;y", "say ""hi"""}, {New DateTime(2024, 1, 31), 1.5}}
        Dim fields(1, 2) As Object
        For r = 0 To 2
            For c = 0 To 1
                fields(c, r) = rows(r, c)
            Next
        Next
        Dim expected = String.Join(vbCrLf, {"a~""b" & vbLf & "c""", If(separator = ";", """x;y""", "x;y") & "~""say """"hi""""""", "2024-01-31~1.5", ""}).Replace("~", character)
        Dim converter As New ArrayToCsvConverter With {.Separator = separator}
        Assert.Equal(expected, converter.ConvertArrayToCsv(rows, Nothing))
        Assert.Equal(expected, converter.ConvertTransposedArrayToCsv(fields, Nothing))
    End Sub

End Class
