Imports System.Text.RegularExpressions

Namespace Galtario.Data

    ''' <summary>
    ''' Expands SQL code: each parameter the server's SqlParameterPattern finds takes the value of
    ''' its name, or NULL when there is none.
    ''' </summary>
    Friend NotInheritable Class DbQueryBuilderSqlCode
        Implements IDbQueryBuilderProcedure

        Private ReadOnly _Server As DbServer
        Private ReadOnly _Code As String

        Friend Sub New(server As DbServer, code As String)
            _Server = server
            _Code = code
        End Sub

        Public Function Query(values As IDictionary(Of String, Object)) As String Implements IDbQueryBuilderProcedure.Query
            Return GetCommand(_Server, _Code, DbQueryBuilder.GetValueGetter(values)).Register() & vbCrLf
        End Function

        ''' <summary>
        ''' Returns the code with the values written as literals, as Excel's command text.
        ''' </summary>
        Friend Shared Function ExpandDbCodeQuery(server As DbServer, code As String, values As IDictionary(Of String, Object)) As String
            Return GetCommand(server, code, DbQueryBuilder.GetValueGetter(values)).Text
        End Function

        ''' <summary>
        ''' Replaces the parameters of the code, without its closing semicolons, by ? markers with
        ''' the values getValue gives for their names (the match without its leading marker
        ''' characters). Strings, quoted names and comments are skipped, as DbSqlParser does.
        ''' </summary>
        Friend Shared Function GetCommand(server As DbServer, code As String, getValue As Func(Of String, Object)) As DbQueryCommand
            code = code.Trim().TrimEnd(";"c).Trim()
            Dim command = New DbQueryCommand(server)
            Dim position = 0
            Dim pattern = "'(?:[^']|'')*'|""[^""]*""|`[^`]*`|--[^\n]*|/\*.*?\*/|(?<parameter>" & server.SqlParameterPattern & ")"
            For Each match As Match In Regex.Matches(code, pattern, RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                If Not match.Groups("parameter").Success Then Continue For
                command.Append(code.Substring(position, match.Index - position))
                command.AppendValue(getValue(Regex.Replace(match.Value, "^[^\w]+", "")), Nothing)
                position = match.Index + match.Length
            Next
            Return command.Append(code.Substring(position))
        End Function

    End Class

End Namespace
