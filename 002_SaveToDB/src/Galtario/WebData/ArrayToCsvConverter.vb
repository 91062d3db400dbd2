Imports System.Globalization
Imports System.Text

Namespace Galtario.WebData

    ''' <summary>
    ''' Writes an Excel value array as CSV text: a header line from the first row, then one line
    ''' per row. Values holding the separator, a quote or a line break are quoted.
    ''' </summary>
    Friend NotInheritable Class ArrayToCsvConverter

#Region " Options "

        ''' <summary>
        ''' The field separator; "Tab" stands for the tab character.
        ''' </summary>
        Friend Property Separator As String = ";"

        ''' <summary>
        ''' Adds a leading _RowNum column that numbers the data rows from 1.
        ''' </summary>
        Friend Property AddRowNumber As Boolean

        ''' <summary>
        ''' Leaves out the header line.
        ''' </summary>
        Friend Property SkipHeaderOutput As Boolean

#End Region

#Region " Convert "

        ''' <summary>
        ''' Converts an array indexed (row, column). The second argument is not used by any caller.
        ''' </summary>
        Friend Function ConvertArrayToCsv(values As Object(,), reserved As Object) As String
            Return ConvertTable(New ObjectTable(values))
        End Function

        ''' <summary>
        ''' Converts an array indexed (field, row). The second argument is not used by any caller.
        ''' </summary>
        Friend Function ConvertTransposedArrayToCsv(values As Object(,), reserved As Object) As String
            Return ConvertTable(New ObjectTableTransposed(values))
        End Function

        Private Function ConvertTable(table As IObjectTable) As String
            Dim csv As New StringBuilder()
            If table.FirstRow < 0 Then Return String.Empty
            Dim separator = GetSeparator(Me.Separator)
            Dim firstRow = If(SkipHeaderOutput, table.FirstRow + 1, table.FirstRow)
            For row = firstRow To table.LastRow
                If AddRowNumber Then
                    csv.Append(If(row = table.FirstRow, "_RowNum", (row - table.FirstRow).ToString(CultureInfo.InvariantCulture)))
                    csv.Append(separator)
                End If
                For column = table.FirstColumn To table.LastColumn
                    If column > table.FirstColumn Then csv.Append(separator)
                    csv.Append(FormatValue(table.GetValue(row, column), separator))
                Next
                csv.Append(vbCrLf)
            Next
            Return csv.ToString()
        End Function

#End Region

#Region " Values "

        Friend Shared Function GetSeparator(separator As String) As String
            If String.IsNullOrEmpty(separator) Then Return ";"
            If String.Equals(separator, "Tab", StringComparison.OrdinalIgnoreCase) Then Return vbTab
            Return separator
        End Function

        ''' <summary>
        ''' Numbers use the invariant culture, dates ISO 8601 (the time only when not midnight).
        ''' </summary>
        Friend Shared Function FormatValue(value As Object, separator As String) As String
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return String.Empty
            Dim text As String
            If TypeOf value Is DateTime Then
                Dim d = DirectCast(value, DateTime)
                text = d.ToString(If(d.TimeOfDay = TimeSpan.Zero, "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss"), CultureInfo.InvariantCulture)
            Else
                text = System.Convert.ToString(value, CultureInfo.InvariantCulture)
            End If
            If text.Contains(separator) OrElse text.Contains("""") OrElse text.Contains(vbCr) OrElse text.Contains(vbLf) Then
                text = """" & text.Replace("""", """""") & """"
            End If
            Return text
        End Function

#End Region

    End Class

End Namespace
