Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Galtario.Data
''' <summary>
''' Templates of text-file, command and macro objects. A template names its parameters in braces,
''' with an optional default value: "sales-{Year=2024}.csv". Also reads a text file as a table.
''' </summary>
Friend NotInheritable Class TextParser
    Private Sub New()
    End Sub

    ''' <summary>{Name} or {Name=Default}.</summary>
    Private Shared ReadOnly ParameterRegex As New Regex("\{([^{}=]+)(?:=([^{}]*))?\}", RegexOptions.Compiled)

#Region "Templates"

    ''' <summary>
    ''' Replaces each parameter by its value, or by its default when values has none.
    ''' </summary>
    Friend Shared Function BuildQuery(ByVal code As String, ByVal values As IDictionary(Of String, Object)) As String
        Return Expand(code, values, Nothing)
    End Function

    ''' <summary>
    ''' Adds the parameter names of the template, in order and once each, and their defaults.
    ''' </summary>
    Friend Shared Sub ExtractParameters(ByVal code As String, ByVal parameterNames As IList(Of String),
                                        ByVal defaultValues As IDictionary(Of String, String))
        If String.IsNullOrEmpty(code) Then Return
        For Each m As Match In ParameterRegex.Matches(code)
            Dim name = m.Groups(1).Value.Trim()
            If parameterNames.Contains(name) Then Continue For
            parameterNames.Add(name)
            If m.Groups(2).Success Then defaultValues(name) = m.Groups(2).Value
        Next
    End Sub

    ''' <summary>
    ''' Reads back the parameter values of commandText, a text built from the template code.
    ''' </summary>
    Friend Shared Sub ExtractParameterValues(ByVal code As String, ByVal commandText As String,
                                             ByVal values As IDictionary(Of String, String))
        ExtractValues(code, commandText, values, Nothing)
    End Sub

    ''' <summary>
    ''' Splits a macro call, "Macro p1, p2" or "Book.xlsm!Macro(p1, ""p 2"")", into its name and
    ''' its parameters without quotes. Returns False for an empty name or an unclosed quote or
    ''' parenthesis.
    ''' </summary>
    Friend Shared Function ParseProcedureParameters(ByVal commandText As String, ByRef name As String,
                                                    ByVal parameters As IList(Of String)) As Boolean
        If String.IsNullOrEmpty(commandText) Then Return False
        Dim text = commandText.Trim()
        Dim nameEnd = text.IndexOfAny(New Char() {"("c, " "c})
        ' A quoted workbook name, 'My Book.xlsm'!Macro, may hold spaces.
        If text.StartsWith("'", StringComparison.Ordinal) Then
            Dim quoteEnd = text.IndexOf("'!", 1, StringComparison.Ordinal)
            If quoteEnd < 0 Then Return False
            nameEnd = text.IndexOfAny(New Char() {"("c, " "c}, quoteEnd)
        End If
        If nameEnd < 0 Then nameEnd = text.Length
        name = text.Substring(0, nameEnd)
        If name.Length = 0 Then Return False
        Dim rest = text.Substring(nameEnd).Trim()
        If rest.StartsWith("(", StringComparison.Ordinal) Then
            If Not rest.EndsWith(")", StringComparison.Ordinal) Then Return False
            rest = rest.Substring(1, rest.Length - 2)
        End If
        If rest.Length = 0 Then Return True
        For Each item In SplitLine(rest, ","c)
            If item Is Nothing Then Return False
            parameters.Add(item.Trim())
        Next
        Return True
    End Function

    ''' <summary>
    ''' Expands the template; escape, when given, is applied to each value.
    ''' </summary>
    Friend Shared Function Expand(ByVal code As String, ByVal values As IDictionary(Of String, Object),
                                  ByVal escape As Func(Of String, String)) As String
        If String.IsNullOrEmpty(code) Then Return code
        Return ParameterRegex.Replace(code,
            Function(m)
                Dim value As Object = Nothing
                Dim text As String
                If values IsNot Nothing AndAlso values.TryGetValue(m.Groups(1).Value.Trim(), value) AndAlso value IsNot Nothing Then
                    text = Convert.ToString(value, CultureInfo.InvariantCulture)
                Else
                    text = m.Groups(2).Value
                End If
                Return If(escape Is Nothing, text, escape(text))
            End Function)
    End Function

    ''' <summary>
    ''' Matches text against the template and adds the value of each parameter found;
    ''' unescape, when given, is applied to each value.
    ''' </summary>
    Friend Shared Sub ExtractValues(ByVal code As String, ByVal text As String,
                                    ByVal values As IDictionary(Of String, String),
                                    ByVal unescape As Func(Of String, String))
        If String.IsNullOrEmpty(code) OrElse text Is Nothing Then Return
        Dim names As New List(Of String)
        Dim pattern As New StringBuilder("^")
        Dim position As Integer = 0
        For Each m As Match In ParameterRegex.Matches(code)
            pattern.Append(Regex.Escape(code.Substring(position, m.Index - position)))
            names.Add(m.Groups(1).Value.Trim())
            pattern.Append("(.*?)")
            position = m.Index + m.Length
        Next
        pattern.Append(Regex.Escape(code.Substring(position))).Append("$")
        Dim found = Regex.Match(text, pattern.ToString(), RegexOptions.Singleline)
        If Not found.Success Then Return
        For i = 0 To names.Count - 1
            Dim value = found.Groups(i + 1).Value
            values(names(i)) = If(unescape Is Nothing, value, unescape(value))
        Next
    End Sub

#End Region

#Region "Text files"

    ''' <summary>
    ''' Reads a delimited text file as a table: the first line gives the column names; the
    ''' delimiter is a tab, a semicolon or a comma, whichever the first line holds most of.
    ''' commandText is the file name with an optional ";CodePage=n"; a relative name is taken
    ''' from currentDirectory. Numbers in the invariant format become Double.
    ''' </summary>
    Friend Shared Function LoadDataTable(ByVal commandText As String, ByVal currentDirectory As String) As DataTable
        Dim fileName = commandText
        Dim encoding As Encoding = Encoding.UTF8
        Dim codePageIndex = commandText.IndexOf(";CodePage=", StringComparison.OrdinalIgnoreCase)
        If codePageIndex >= 0 Then
            fileName = commandText.Substring(0, codePageIndex)
            encoding = Encoding.GetEncoding(Integer.Parse(commandText.Substring(codePageIndex + 10), CultureInfo.InvariantCulture))
        End If
        If Not String.IsNullOrEmpty(currentDirectory) Then fileName = Path.Combine(currentDirectory, fileName)

        Dim lines = File.ReadAllLines(fileName, encoding).Where(Function(line) line.Length > 0).ToArray()
        Dim table As New DataTable("Data") With {.Locale = CultureInfo.InvariantCulture}
        If lines.Length = 0 Then Return table
        Dim delimiter = {vbTab(0), ";"c, ","c}.OrderByDescending(Function(c) lines(0).Count(Function(x) x = c)).First()
        For Each name In SplitLine(lines(0), delimiter)
            table.Columns.Add(name, GetType(Object))
        Next
        For Each line In lines.Skip(1)
            Dim row = table.NewRow()
            Dim cells = SplitLine(line, delimiter)
            For i = 0 To Math.Min(cells.Count, table.Columns.Count) - 1
                Dim number As Double
                If Double.TryParse(cells(i), NumberStyles.Float, CultureInfo.InvariantCulture, number) Then
                    row(i) = number
                ElseIf Not String.IsNullOrEmpty(cells(i)) Then
                    row(i) = cells(i)
                End If
            Next
            table.Rows.Add(row)
        Next
        Return table
    End Function

    ''' <summary>
    ''' Splits a line at the delimiter outside double quotes; "" inside quotes is one quote.
    ''' An unclosed quote gives Nothing as the last item.
    ''' </summary>
    Private Shared Function SplitLine(ByVal line As String, ByVal delimiter As Char) As IList(Of String)
        Dim items As New List(Of String)
        Dim item As New StringBuilder()
        Dim quoted = False
        Dim i = 0
        While i < line.Length
            Dim c = line(i)
            If quoted Then
                If c = """"c AndAlso i + 1 < line.Length AndAlso line(i + 1) = """"c Then
                    item.Append(c)
                    i += 1
                ElseIf c = """"c Then
                    quoted = False
                Else
                    item.Append(c)
                End If
            ElseIf c = """"c Then
                quoted = True
            ElseIf c = delimiter Then
                items.Add(item.ToString())
                item.Clear()
            Else
                item.Append(c)
            End If
            i += 1
        End While
        items.Add(If(quoted, Nothing, item.ToString()))
        Return items
    End Function

#End Region

End Class
End Namespace
