Namespace Galtario.Core
''' <summary>
''' A window that shows a text: HTML in a web browser, anything else as plain text.
''' </summary>
Friend Class FormHtml
    Inherits Form

    Private ReadOnly _Browser As New WebBrowser With {.Dock = DockStyle.Fill, .Visible = False}
    Private ReadOnly _TextBox As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ReadOnly = True,
        .ScrollBars = ScrollBars.Both, .WordWrap = False, .Font = New Font(FontFamily.GenericMonospace, 9.0!)}

    Public Sub New()
        Width = 640
        Height = 480
        StartPosition = FormStartPosition.CenterScreen
        Controls.Add(_Browser)
        Controls.Add(_TextBox)
    End Sub

    ''' <summary>The caption of the source the text came from (a reused window is found by it).</summary>
    Friend Property SourceCaption As String

    ''' <summary>When True (the default), a text that starts with a tag is shown as HTML; when False, every text is shown as plain text.</summary>
    Friend Property DetectTextFormat As Boolean = True

    Private _HtmlText As String
    ''' <summary>The text shown.</summary>
    Friend Property HtmlText As String
        Get
            Return _HtmlText
        End Get
        Set(value As String)
            _HtmlText = value
            Dim isHtml = DetectTextFormat AndAlso value IsNot Nothing AndAlso value.TrimStart().StartsWith("<", StringComparison.Ordinal)
            _Browser.Visible = isHtml
            _TextBox.Visible = Not isHtml
            _TextBox.Text = If(isHtml, Nothing, value)
            If isHtml Then _Browser.DocumentText = value
        End Set
    End Property

End Class
End Namespace
