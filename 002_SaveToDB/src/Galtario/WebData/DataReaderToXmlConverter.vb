Namespace Galtario.WebData

    ''' <summary>
    ''' Builds HTML pages around exported tables.
    ''' </summary>
    Friend NotInheritable Class DataReaderToXmlConverter

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Puts the title (HTML-encoded) and the table HTML into the template's {title} and {table}
        ''' markers. The third argument is not used by any caller.
        ''' </summary>
        Friend Shared Function MakeHtml(template As String, title As String, reserved As Object, tableHtml As String) As String
            Return template.Replace("{title}", System.Net.WebUtility.HtmlEncode(title)).Replace("{table}", tableHtml)
        End Function

    End Class

End Namespace
