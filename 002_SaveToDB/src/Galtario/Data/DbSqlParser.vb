Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Galtario.Data

    ''' <summary>
    ''' Reads SQL command texts: the object and its type, the select list, the values of the WHERE
    ''' clause and of a routine call, and the parameters of SQL code.
    ''' </summary>
    ''' <remarks>
    ''' The texts read are the ones the add-in writes: SELECT list FROM object [WHERE name = value
    ''' AND …], EXEC object args, CALL object(args), {call object(args)}, SELECT * FROM
    ''' object(args) and SELECT object(args). Anything else is a query that names no single object.
    ''' </remarks>
    Friend NotInheritable Class DbSqlParser

        Private Sub New()
        End Sub

#Region "Patterns"

        Private Const Identifier As String = "(?:\[[^\]]*\]|""[^""]*""|`[^`]*`|[\w$#@]+)"
        Private Const QualifiedName As String = Identifier & "(?:\s*\.\s*" & Identifier & ")*"
        Private Const QuotedText As String = "'(?:[^']|'')*'"
        Private Const Literal As String =
            "(?:(?:N|DATE|TIME|TIMESTAMP)\s*)?" & QuotedText & "(?:::\w+)?" &
            "|\{\s*(?:d|t|ts)\s*" & QuotedText & "\s*\}" &
            "|[-+]?\d+(?:\.\d+)?(?:[eE][-+]?\d+)?" &
            "|NULL\b|TRUE\b|FALSE\b"
        ' Routine arguments: literals, other text, and one level of parentheses.
        Private Const ArgumentList As String = "(?<arguments>(?:" & QuotedText & "|[^()']|\((?:" & QuotedText & "|[^()'])*\))*)"
        Private Const Options As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline Or RegexOptions.CultureInvariant

        Private Shared ReadOnly ObjectNameRegex As New Regex("^" & QualifiedName & "$", Options)
        Private Shared ReadOnly SelectRegex As New Regex(
            "^SELECT\s+(?<list>.+?)\s+FROM\s+(?<object>" & QualifiedName & ")\s*(?<call>\(" & ArgumentList & "\))?" &
            "\s*(?:\bWHERE\s+(?<where>.+?))?\s*(?:\bORDER\s+BY\s+.+)?$", Options)
        Private Shared ReadOnly FunctionSelectRegex As New Regex(
            "^SELECT\s+(?<object>" & QualifiedName & ")\s*\(" & ArgumentList & "\)$", Options)
        Private Shared ReadOnly ExecRegex As New Regex(
            "^EXEC(?:UTE)?\s+(?<object>" & QualifiedName & ")(?:\s+" & ArgumentList & ")?$", Options)
        Private Shared ReadOnly CallRegex As New Regex(
            "^(?<brace>\{)?\s*CALL\s+(?<object>" & QualifiedName & ")\s*(?:\(" & ArgumentList & "\))?\s*(?(brace)\})$", Options)
        Private Shared ReadOnly ConditionRegex As New Regex(
            "^(?<name>" & QualifiedName & ")\s*(?:=\s*(?<value>" & Literal & ")|IS\s+(?<not>NOT\s+)?NULL)$", Options)
        Private Shared ReadOnly ArgumentRegex As New Regex(
            "^(?:(?<name>@?\w+)\s*(?:=>|=)\s*)?(?<value>" & Literal & ")$", Options)
        Private Shared ReadOnly LiteralRegex As New Regex("^(?:" & Literal & ")$", Options)

#End Region

#Region "Object and type"

        ''' <summary>
        ''' True when the text is SQL code rather than an object name: it holds white space, a
        ''' semicolon or a parenthesis outside quoted names.
        ''' </summary>
        Friend Shared Function IsSqlCode(ByVal text As String) As Boolean
            If String.IsNullOrEmpty(text) Then Return False
            Dim unquoted = Regex.Replace(text.Trim(), "\[[^\]]*\]|""[^""]*""|`[^`]*`", "x")
            Return unquoted.IndexOfAny(New Char() {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf, ";"c, "("c, "="c}) >= 0
        End Function

        ''' <summary>
        ''' VIEW for an object name or a select from an object, FUNCTION for a select of or from a
        ''' function call, PROCEDURE for EXEC and CALL, QUERY for anything else.
        ''' </summary>
        Friend Shared Function GetObjectTypeFromCommandText(ByVal commandText As String) As String
            Dim text = TrimCommand(commandText)
            If String.IsNullOrEmpty(text) Then Return "QUERY"
            If ObjectNameRegex.IsMatch(text) Then Return "VIEW"
            If ExecRegex.IsMatch(text) OrElse CallRegex.IsMatch(text) Then Return "PROCEDURE"
            If FunctionSelectRegex.IsMatch(text) Then Return "FUNCTION"
            Dim selectMatch = MatchSimpleSelect(text)
            If selectMatch Is Nothing Then Return "QUERY"
            Return If(selectMatch.Groups("call").Success, "FUNCTION", "VIEW")
        End Function

        ''' <summary>
        ''' The object a command reads, as written in the text, or Nothing for a query that names
        ''' no single object.
        ''' </summary>
        Friend Shared Function GetQueryObjectFromCommandText(ByVal commandText As String) As String
            Dim text = TrimCommand(commandText)
            If String.IsNullOrEmpty(text) Then Return Nothing
            If ObjectNameRegex.IsMatch(text) Then Return text
            Dim m = ExecRegex.Match(text)
            If Not m.Success Then m = CallRegex.Match(text)
            If Not m.Success Then m = FunctionSelectRegex.Match(text)
            If Not m.Success Then m = MatchSimpleSelect(text)
            If m Is Nothing OrElse Not m.Success Then Return Nothing
            Return m.Groups("object").Value
        End Function

        ''' <summary>
        ''' A select of plain columns (or *) from one object with a WHERE clause of equality and
        ''' NULL tests only; Nothing for any other text.
        ''' </summary>
        Private Shared Function MatchSimpleSelect(ByVal text As String) As Match
            Dim m = SelectRegex.Match(text)
            If Not m.Success Then Return Nothing
            For Each item In SplitTopLevel(m.Groups("list").Value, ","c)
                If item <> "*" AndAlso Not ObjectNameRegex.IsMatch(item) AndAlso
                    Not Regex.IsMatch(item, "^" & QualifiedName & "\s*\.\s*\*$|\sAS\s+" & Identifier & "$", Options) Then Return Nothing
            Next
            If m.Groups("where").Success AndAlso
                Not ParseConditions(m.Groups("where").Value, New Dictionary(Of String, String)) Then Return Nothing
            Return m
        End Function

#End Region

#Region "Select list and values"

        ''' <summary>
        ''' Adds the column names of the select list, without quotes. A select of * adds nothing.
        ''' </summary>
        Friend Shared Sub ParseSelectFields(ByVal commandText As String, ByVal selectFields As ICollection(Of String))
            Dim m = SelectRegex.Match(TrimCommand(commandText))
            If Not m.Success Then Return
            For Each item In SplitTopLevel(m.Groups("list").Value, ","c)
                If item.EndsWith("*", StringComparison.Ordinal) Then Continue For
                Dim aliasMatch = Regex.Match(item, "\s(?:AS\s+)?(?<alias>" & Identifier & ")$", Options)
                If aliasMatch.Success AndAlso Not ObjectNameRegex.IsMatch(item) Then
                    selectFields.Add(Unquote(aliasMatch.Groups("alias").Value))
                Else
                    selectFields.Add(LastNamePart(item))
                End If
            Next
        End Sub

        ''' <summary>
        ''' Adds the values a command gives: name = value pairs of the WHERE clause of a select
        ''' (NULL for IS NULL, NOT NULL for IS NOT NULL), and the arguments of a routine call, by
        ''' name when named (without the @) and else by their one-based position.
        ''' </summary>
        Friend Shared Sub ExtractQueryValues(ByVal commandText As String, ByVal values As IDictionary(Of String, String))
            Dim text = TrimCommand(commandText)
            If String.IsNullOrEmpty(text) Then Return
            Dim m = ExecRegex.Match(text)
            If Not m.Success Then m = CallRegex.Match(text)
            If Not m.Success Then m = FunctionSelectRegex.Match(text)
            If m.Success Then
                ParseArguments(m.Groups("arguments").Value, values)
                Return
            End If
            m = SelectRegex.Match(text)
            If Not m.Success Then Return
            If m.Groups("call").Success Then ParseArguments(m.Groups("arguments").Value, values)
            If m.Groups("where").Success Then ParseConditions(m.Groups("where").Value, values)
        End Sub

        Private Shared Function ParseConditions(ByVal where As String, ByVal values As IDictionary(Of String, String)) As Boolean
            For Each condition In Regex.Split(where, "\s+AND\s+(?=(?:[^']*'[^']*')*[^']*$)", Options)
                Dim m = ConditionRegex.Match(condition.Trim())
                If Not m.Success Then Return False
                Dim name = LastNamePart(m.Groups("name").Value)
                If m.Groups("value").Success Then
                    values(name) = UnquoteLiteral(m.Groups("value").Value)
                Else
                    values(name) = If(m.Groups("not").Success, "NOT NULL", "NULL")
                End If
            Next
            Return True
        End Function

        Private Shared Sub ParseArguments(ByVal arguments As String, ByVal values As IDictionary(Of String, String))
            If String.IsNullOrWhiteSpace(arguments) Then Return
            Dim position = 0
            For Each argument In SplitTopLevel(arguments, ","c)
                position += 1
                Dim m = ArgumentRegex.Match(argument)
                If Not m.Success Then Continue For
                Dim name = If(m.Groups("name").Success, m.Groups("name").Value.TrimStart("@"c),
                    position.ToString(CultureInfo.InvariantCulture))
                values(name) = UnquoteLiteral(m.Groups("value").Value)
            Next
        End Sub

#End Region

#Region "Parameters of SQL code"

        ''' <summary>
        ''' Adds the names of the parameters that the pattern finds in the code, outside strings
        ''' and comments, once each and in order, without their prefix characters (@id gives id).
        ''' SQL code declares no default values, so defaultValues is left as it is.
        ''' </summary>
        Friend Shared Sub ExtractParameters(ByVal code As String, ByVal parameterPattern As String,
            ByVal parameterNames As IList(Of String), ByVal defaultValues As IDictionary(Of String, String))

            For Each name In FindParameters(code, parameterPattern).Select(Function(m) ParameterName(m.Value))
                If Not parameterNames.Contains(name, StringComparer.OrdinalIgnoreCase) Then parameterNames.Add(name)
            Next
        End Sub

        ''' <summary>
        ''' Adds the names of the parameters that the pattern finds in a command text.
        ''' </summary>
        Friend Shared Sub ExtractParameterNames(ByVal commandText As String, ByVal parameterPattern As String,
            ByVal parameterNames As IList(Of String))

            ExtractParameters(commandText, parameterPattern, parameterNames, Nothing)
        End Sub

        ''' <summary>
        ''' Reads the parameter values out of a command text made from the code by putting a
        ''' literal in place of each parameter. Nothing is added when the text does not fit the
        ''' code.
        ''' </summary>
        Friend Shared Sub ExtractParameterValues(ByVal code As String, ByVal parameterPattern As String,
            ByVal commandText As String, ByVal values As IDictionary(Of String, String))

            If String.IsNullOrEmpty(code) OrElse String.IsNullOrEmpty(commandText) Then Return
            code = TrimCommand(code)
            Dim builder As New StringBuilder("^")
            Dim names As New List(Of String)
            Dim position = 0
            For Each m In FindParameters(code, parameterPattern)
                builder.Append(EscapeText(code.Substring(position, m.Index - position)))
                builder.AppendFormat(CultureInfo.InvariantCulture, "(?<p{0}>{1}|[^\s,;()]+)", names.Count, Literal)
                names.Add(ParameterName(m.Value))
                position = m.Index + m.Length
            Next
            builder.Append(EscapeText(code.Substring(position))).Append("$")

            Dim match = Regex.Match(TrimCommand(commandText), builder.ToString(), Options)
            If Not match.Success Then Return
            For i = 0 To names.Count - 1
                If Not values.ContainsKey(names(i)) Then values(names(i)) = UnquoteLiteral(match.Groups("p" & i.ToString(CultureInfo.InvariantCulture)).Value)
            Next
        End Sub

        Private Shared Function FindParameters(ByVal code As String, ByVal parameterPattern As String) As IEnumerable(Of Group)
            If String.IsNullOrEmpty(code) OrElse String.IsNullOrEmpty(parameterPattern) Then Return Enumerable.Empty(Of Group)()
            ' Strings, quoted names and comments are matched first so that nothing inside them
            ' counts as a parameter.
            Dim skipped = QuotedText & "|""[^""]*""|`[^`]*`|--[^\n]*|/\*.*?\*/"
            Return Regex.Matches(code, skipped & "|(?<parameter>" & parameterPattern & ")", Options).
                Cast(Of Match)().
                Where(Function(m) m.Groups("parameter").Success).
                Select(Function(m) m.Groups("parameter"))
        End Function

        Private Shared Function ParameterName(ByVal text As String) As String
            Return Regex.Replace(text, "^[^\w]+", "")
        End Function

        Private Shared Function EscapeText(ByVal text As String) As String
            Return Regex.Replace(Regex.Escape(text), "(?:\\ |\\t|\\r|\\n|\s)+", "\s*")
        End Function

#End Region

#Region "Text helpers"

        Private Shared Function TrimCommand(ByVal text As String) As String
            If text Is Nothing Then Return Nothing
            Return text.Trim().TrimEnd(";"c).Trim()
        End Function

        ''' <summary>
        ''' Splits at separators outside quotes and parentheses, trimming the parts.
        ''' </summary>
        Private Shared Function SplitTopLevel(ByVal text As String, ByVal separator As Char) As IList(Of String)
            Dim parts As New List(Of String)
            Dim depth = 0
            Dim quote As Char = Nothing
            Dim start = 0
            For i = 0 To text.Length - 1
                Dim c = text(i)
                If quote <> Nothing Then
                    If c = quote OrElse (quote = "["c AndAlso c = "]"c) Then quote = Nothing
                ElseIf c = "'"c OrElse c = """"c OrElse c = "`"c OrElse c = "["c Then
                    quote = c
                ElseIf c = "("c Then
                    depth += 1
                ElseIf c = ")"c Then
                    depth -= 1
                ElseIf c = separator AndAlso depth = 0 Then
                    parts.Add(text.Substring(start, i - start).Trim())
                    start = i + 1
                End If
            Next
            parts.Add(text.Substring(start).Trim())
            Return parts
        End Function

        Private Shared Function Unquote(ByVal name As String) As String
            If name.Length >= 2 AndAlso
                ((name.StartsWith("[", StringComparison.Ordinal) AndAlso name.EndsWith("]", StringComparison.Ordinal)) OrElse
                 (name.StartsWith("""", StringComparison.Ordinal) AndAlso name.EndsWith("""", StringComparison.Ordinal)) OrElse
                 (name.StartsWith("`", StringComparison.Ordinal) AndAlso name.EndsWith("`", StringComparison.Ordinal))) Then
                Return name.Substring(1, name.Length - 2)
            End If
            Return name
        End Function

        Private Shared Function LastNamePart(ByVal qualifiedName As String) As String
            Dim parts = Regex.Matches(qualifiedName, Identifier, Options)
            Return Unquote(parts(parts.Count - 1).Value)
        End Function

        ''' <summary>
        ''' The value of an SQL literal: quoted text without its quotes, prefix and cast; other
        ''' literals and unknown text as written.
        ''' </summary>
        Private Shared Function UnquoteLiteral(ByVal text As String) As String
            text = text.Trim()
            If Not LiteralRegex.IsMatch(text) Then Return text
            Dim first = text.IndexOf("'"c)
            If first < 0 Then Return text
            Dim last = text.LastIndexOf("'"c)
            Return text.Substring(first + 1, last - first - 1).Replace("''", "'")
        End Function

#End Region

    End Class

End Namespace
