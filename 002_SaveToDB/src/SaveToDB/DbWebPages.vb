' Opens add-in web pages through the system's default handler, choosing a Russian or a general
' site base address from LocalizationManager's culture.
Imports Galtario.Core

Namespace SaveToDB

Friend NotInheritable Class DbWebPages
    Private Sub New()
    End Sub

    Friend Shared Function OpenWebPage(ByVal name As String) As Boolean
        ' name is appended directly to the base address, which ends in a slash, so a name such as
        ' "help" yields the base address followed by "help".
        Dim url = DbWebPages.GetWebsiteUrl() + name
        Try
            System.Diagnostics.Process.Start(url)
            Return True
        Catch e1 As System.ComponentModel.Win32Exception
            Return False
        Catch e2 As System.ObjectDisposedException
            Return False
        Catch e3 As System.IO.FileNotFoundException
            Return False
        End Try
    End Function

    Friend Shared Function GetWebsiteUrl() As String
        Dim languageName = LocalizationManager.CultureInfo.TwoLetterISOLanguageName
        ' Only the two-letter code "ru" selects the Russian address, and regional cultures such as
        ' ru-RU also report "ru"; every other language gets the default.
        Select Case languageName
            Case "ru"
                Return "http://www.addin-site-ru.example/"

            Case Else
                Return "http://www.addin-site.example/"

        End Select
    End Function

End Class
End Namespace
