Imports System.Text.RegularExpressions

Namespace Galtario.Data
''' <summary>
''' URL templates of web objects: "https://host/quotes?symbol={Symbol=MSFT};RootPath=data;Pages=3".
''' Parameters are written as in TextParser; values are URL-escaped. The terms ";RootPath=" and
''' ";Pages=" after the URL are options of the load, not part of the address; Pages is also a
''' parameter whose default is the term's value.
''' </summary>
Friend NotInheritable Class HttpParser
    Private Sub New()
    End Sub

    Private Shared ReadOnly TermsRegex As New Regex(";(RootPath|Pages)=[^;]*", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
    Private Shared ReadOnly PagesRegex As New Regex(";Pages=([^;]*)", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
    Private Shared ReadOnly YqlRegex As New Regex("\bfrom\s+([\w.]+)", RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    ''' <summary>
    ''' The address to load: the template expanded with values, without the load options.
    ''' </summary>
    Friend Shared Function BuildQuery(ByVal code As String, ByVal values As IDictionary(Of String, Object)) As String
        Return ExpandHttpQuery(code, values)
    End Function

    ''' <summary>
    ''' Expands the template with values, or with the defaults when values is Nothing, and drops the
    ''' load options.
    ''' </summary>
    Friend Shared Function ExpandHttpQuery(ByVal url As String, ByVal values As IDictionary(Of String, Object)) As String
        If String.IsNullOrEmpty(url) Then Return url
        Return TextParser.Expand(TermsRegex.Replace(url, ""), values, AddressOf Uri.EscapeDataString)
    End Function

    Friend Shared Sub ExtractParameters(ByVal code As String, ByVal parameterNames As IList(Of String),
                                        ByVal defaultValues As IDictionary(Of String, String))
        If String.IsNullOrEmpty(code) Then Return
        TextParser.ExtractParameters(TermsRegex.Replace(code, ""), parameterNames, defaultValues)
        Dim pages = PagesRegex.Match(code)
        If pages.Success AndAlso Not parameterNames.Contains("Pages") Then
            parameterNames.Add("Pages")
            defaultValues("Pages") = pages.Groups(1).Value
        End If
    End Sub

    Friend Shared Sub ExtractParameterValues(ByVal code As String, ByVal commandText As String,
                                             ByVal values As IDictionary(Of String, String))
        If String.IsNullOrEmpty(code) Then Return
        TextParser.ExtractValues(TermsRegex.Replace(code, ""), commandText, values, AddressOf Uri.UnescapeDataString)
    End Sub

    ''' <summary>
    ''' For a YQL address (".../yql?q=select * from yahoo.finance.quotes where ..."), the table named
    ''' after FROM; otherwise Nothing.
    ''' </summary>
    Friend Shared Function GetYqlObject(ByVal url As String) As String
        If String.IsNullOrEmpty(url) Then Return Nothing
        Dim query = Regex.Match(url, "/yql\?(?:.*&)?q=([^&;]*)", RegexOptions.IgnoreCase)
        If Not query.Success Then Return Nothing
        Dim table = YqlRegex.Match(Uri.UnescapeDataString(query.Groups(1).Value.Replace("+", " ")))
        Return If(table.Success, table.Groups(1).Value, Nothing)
    End Function

End Class
End Namespace
