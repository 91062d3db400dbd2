Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Security
Imports System.Security.Cryptography
Imports System.Text
Imports Galtario.WinAPI

Namespace SaveToDB
Partial Public Class TaskPartHtml
    ''' <summary>
    ''' Clears through HtmlText, so the browser is reset as well.
    ''' </summary>
    Public Overrides Sub Clear()
        Me.HtmlText = Nothing
    End Sub

    Private Shared _TempPath As String
    Public Shared Property TempPath As String
        Get
            ' On the first read without a value set, uses the user temp folder plus a SaveToDB
            ' subfolder and creates it. An explicitly set value is used as given, and its folder
            ' is not created.
            If String.IsNullOrEmpty(_TempPath) Then
                _TempPath = Path.GetTempPath & "SaveToDB\"
                Directory.CreateDirectory(_TempPath)
            End If

            Return _TempPath
        End Get
        Set(value As String)
            _TempPath = value
        End Set
    End Property

    ''' <summary>
    ''' Temp file holding prepared XML. PrepareXml sets it, the setter navigates to it, and
    ''' DocumentCompleted deletes it and clears it.
    ''' </summary>
    Private FileName As String
    Private _HtmlText As String
    ''' <summary>
    ''' Cache files this instance has downloaded, compared without regard to case.
    ''' </summary>
    Private LoadedFiles As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Text containing "&lt;html" is shown as is. XML without that tag is written to a temp file
    ''' and navigated to. Any other text is escaped and wrapped in a pre block; for example "a&lt;b"
    ''' becomes &lt;html&gt;&lt;body&gt;&lt;pre&gt;, CRLF, a&amp;lt;b, CRLF,
    ''' &lt;/pre&gt;&lt;/body&gt;&lt;/html&gt;.
    ''' </summary>
    Public Property HtmlText As String
        Get
            Return _HtmlText
        End Get
        Set(value As String)
            _HtmlText = value
            Dim hasHtmlTag As Boolean = value IsNot Nothing AndAlso value.IndexOf("<html", StringComparison.OrdinalIgnoreCase) >= 0
            Dim isXml As Boolean = value IsNot Nothing AndAlso Not hasHtmlTag AndAlso value.IndexOf("<?xml", StringComparison.OrdinalIgnoreCase) >= 0
            If isXml Then
                PrepareXml(value)
            ElseIf Not hasHtmlTag AndAlso value IsNot Nothing Then
                ' The ampersand is replaced first so the entities added for < and > are not
                ' escaped a second time.
                value = String.Format(CultureInfo.InvariantCulture, "<html><body><pre>{0}{1}{0}</pre></body></html>",
                    vbCrLf,
                    value.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;"))
            End If

            ' Stops any pending navigation before new content is loaded.
            WebBrowser1.Stop()
            ' Without a prepared file, the raw XML is assigned as document text.
            If isXml AndAlso Not String.IsNullOrEmpty(FileName) Then
                WebBrowser1.Navigate(New Uri(FileName))
            Else
                WebBrowser1.DocumentText = value
            End If
        End Set
    End Property

    Private Sub PrepareXml(value As String)

        ' get stylesheet reference and copy remote files to local cache
        Dim href As String = GetStylesheetHref(value)
        If href IsNot Nothing AndAlso (href.StartsWith("http://", StringComparison.Ordinal) OrElse href.StartsWith("https://", StringComparison.Ordinal)) Then
            Dim cacheUrl As String = GetCacheUrl(href, TempPath)
            If Not LoadedFiles.Contains(cacheUrl) OrElse Not File.Exists(cacheUrl) Then
                Dim wc As WebClient = Nothing
                Try
                    wc = New Net.WebClient
                    wc.DownloadFile(href, cacheUrl)   ' non-async download
                    LoadedFiles.Add(cacheUrl)
                Catch ex As Exception
                    cacheUrl = Nothing
                Finally
                    If wc IsNot Nothing Then wc.Dispose()
                End Try
            End If

            ' replace stylesheet reference with local path
            If Not String.IsNullOrEmpty(cacheUrl) Then
                Try
                    Dim localPath As String = (New Uri(cacheUrl)).ToString
                    value = value.Replace(href, localPath)
                Catch ex As Exception

                End Try

            End If
        End If

        ' save to temp
        FileName = Path.GetTempFileName
        File.WriteAllText(FileName, value, Encoding.UTF8)

    End Sub

    ''' <summary>
    ''' Finds the first "&lt;?xml-stylesheet", then the next href=", and returns the text up to the
    ''' closing quote; Nothing if any marker is missing. Example: &lt;?xml-stylesheet
    ''' type="text/xsl" href="s.xsl"?&gt; yields s.xsl.
    ''' </summary>
    Private Shared Function GetStylesheetHref(text As String) As String

        Dim xmlStringBuilder As String = "<?xml-stylesheet"
        Dim cssStringBuilder As String = "href="""

        ' find stylesheet tag
        Dim pos As Integer = text.IndexOf(xmlStringBuilder, StringComparison.Ordinal)
        If pos < 0 Then Return Nothing

        ' find first css href after style link
        pos = text.IndexOf(cssStringBuilder, pos, StringComparison.Ordinal)
        If pos < 0 Then Return Nothing

        ' extract name of cascading style sheet
        pos += cssStringBuilder.Length
        Dim pos2 As Integer = text.IndexOf(""""c, pos)
        If pos2 < 0 Then Return Nothing

        Return text.Substring(pos, pos2 - pos)

    End Function

    ''' <summary>
    ''' Turns each character that is invalid in file names into % plus two lowercase hex digits; for
    ''' example "/" becomes %2f and ":" becomes %3a. If the combined path reaches 260 characters,
    ''' the 32-hex-digit MD5 hash of the UTF-8 URL is used as the name instead, so the name stays
    ''' short and the same URL always maps to the same file.
    ''' </summary>
    Private Shared Function GetCacheUrl(url As String, dir As String) As String

        ' make cache file name from url.
        ' replace any invalid characters with hexadecimal values
        Dim urlFix As New StringBuilder(url)
        For Each ch As Char In Path.GetInvalidFileNameChars
            urlFix.Replace(ch.ToString, "%" & Asc(ch).ToString("x2", CultureInfo.InvariantCulture))
        Next

        ' if cache file less than max directory length then return it
        Dim retval As String = Path.Combine(dir, urlFix.ToString)
        If retval.Length < 260 Then Return retval

        ' convert url to bytes
        Dim urlBytes() As Byte = Encoding.UTF8.GetBytes(url)

        ' calculate md5 crytographic hash of url
        Using md5Hash As MD5 = MD5.Create()
            Dim hashBytes() As Byte = md5Hash.ComputeHash(urlBytes)
            urlFix.Clear()
            For i As Integer = 0 To hashBytes.Length - 1 ' convert to string
                urlFix.Append(hashBytes(i).ToString("x2", CultureInfo.InvariantCulture))
            Next
        End Using

        ' create new cache file name
        retval = Path.Combine(dir, urlFix.ToString)
        Return retval

    End Function

    ''' <summary>
    ''' Turns off scrollbars when the control loads; sizing to the content is handled instead by
    ''' resizing the part in DocumentCompleted.
    ''' </summary>
    Private Sub TaskPaneHtml_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

        NativeMethods.DisableWebBrowserClick()

        ' this just removes the need to scroll down longer documents but then Excel.exe does ont respond too well
        WebBrowser1.ScrollBarsEnabled = False
    End Sub

    ''' <summary>
    ''' Returns an empty Size when there is no document or body. Otherwise takes the furthest right
    ''' and bottom edges of the body's direct children, caps the width at the widest table's right
    ''' edge, adds 40 pixels each way, and raises the height to width divided by 1.618 when it is
    ''' lower. Example: edges at 400 by 100 become 440 by 140; since 140 times 1.618 is about 226
    ''' and below 440, the height becomes round(440 / 1.618), which is 272.
    ''' </summary>
    Private Function GetBrowserPreferredSize(browser As WebBrowser) As Drawing.Size

        If browser.Document Is Nothing Then Return Nothing
        If WebBrowser1.Document.Body Is Nothing Then Return Nothing

        ' if no elements then get document scroll rectangle
        If WebBrowser1.Document.Body.Children.Count = 0 Then
            Return WebBrowser1.Document.Body.ScrollRectangle.Size
        End If

        ' get maximum element bounding rectangle
        Dim preferred As Drawing.Size
        Dim tableMaxW As Integer = 0
        For Each element As HtmlElement In WebBrowser1.Document.Body.Children
            If String.Equals(element.TagName, "table", StringComparison.OrdinalIgnoreCase) Then
                If tableMaxW < element.OffsetRectangle.X + element.OffsetRectangle.Width Then
                    tableMaxW = element.OffsetRectangle.X + element.OffsetRectangle.Width
                End If
            End If
            If preferred.Width < element.OffsetRectangle.X + element.OffsetRectangle.Width Then
                preferred.Width = element.OffsetRectangle.X + element.OffsetRectangle.Width
            End If
            If preferred.Height < element.OffsetRectangle.Y + element.OffsetRectangle.Height Then
                preferred.Height = element.OffsetRectangle.Y + element.OffsetRectangle.Height
            End If
        Next

        ' When the body has a table, the width is capped at the table's right edge so wider
        ' elements don't widen the part past it.
        If tableMaxW > 0 AndAlso preferred.Width > tableMaxW Then preferred.Width = tableMaxW

        preferred.Width += 40
        preferred.Height += 40

        ' set height by golden ratio
        If preferred.Height * 1.618 < preferred.Width Then preferred.Height = CInt(Math.Round(preferred.Width / 1.618))

        Return preferred

    End Function

    ''' <summary>
    ''' After each load, copies the document title to the part and deletes the temp XML file,
    ''' ignoring IO and security errors. Unless the part fills the pane, it then resizes the part
    ''' along its dock axis so the browser matches the preferred size. That size is capped at the
    ''' browser's current size, so the part can only shrink.
    ''' </summary>
    Private Sub WebBrowser1_DocumentCompleted(sender As System.Object, e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs) Handles WebBrowser1.DocumentCompleted

        ' set title of part to match html
        Dim title As String = WebBrowser1.DocumentTitle
        If Not String.IsNullOrEmpty(title) Then Me.Text = title

        If Not String.IsNullOrEmpty(FileName) AndAlso File.Exists(FileName) Then
            Try
                File.Delete(FileName)
            Catch ex As IOException
            Catch ex As SecurityException
            End Try
            FileName = Nothing
        End If

        If Me.Dock = DockStyle.Fill Then Exit Sub

        ' get preferred size of contents and resize to contain html text
        Dim preferred As Drawing.Size = GetBrowserPreferredSize(WebBrowser1)

        If preferred.Width > WebBrowser1.Size.Width Then preferred.Width = WebBrowser1.Size.Width
        If preferred.Height > WebBrowser1.Size.Height Then preferred.Height = WebBrowser1.Size.Height
        ' An empty size from GetBrowserPreferredSize ends here without resizing.
        If preferred.Width <= 0 Or preferred.Height <= 0 Then Exit Sub

        Select Case Me.Dock
            Case DockStyle.Top, DockStyle.Bottom
                Me.Height += preferred.Height - WebBrowser1.Height
            Case DockStyle.Left, DockStyle.Right
                Me.Width += preferred.Width - WebBrowser1.Width
            Case DockStyle.None
                Me.Height += preferred.Height - WebBrowser1.Height
                Me.Width += preferred.Width - WebBrowser1.Width
        End Select

    End Sub

End Class
End Namespace
