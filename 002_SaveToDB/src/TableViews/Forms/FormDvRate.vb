' Lets the user rate the program on a five-step scale and sends that rating to a web endpoint. On
' load the radio buttons show the stored vote. Clicking the rate button builds a form-encoded
' string of program version, install ID, vote and UI culture, and sends it with up to three
' attempts. On success it stores the vote and shows the returned HTML in a dialog.
Imports Galtario
Imports Galtario.Core

Namespace TableViews.Forms
Friend Class FormDvRate
    Private Sub Form_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.RateValue = DvRegistry.Vote

        LocalizationManager.Load(Me)
    End Sub

    ''' <summary>
    ''' Maps the buttons to 1 (very good) through 5 (very bad); with none checked, or when set to a
    ''' value outside 1–5, it falls back to 3.
    ''' </summary>
    Private Property RateValue() As Integer
        Get
            If Me.RadioButtonVeryGood.Checked Then Return 1
            If Me.RadioButtonGood.Checked Then Return 2
            If Me.RadioButtonSoSo.Checked Then Return 3
            If Me.RadioButtonBad.Checked Then Return 4
            If Me.RadioButtonVeryBad.Checked Then Return 5
            Return 3
        End Get
        Set(ByVal value As Integer)
            Select Case value
                Case 1
                    Me.RadioButtonVeryGood.Checked = True
                Case 2
                    Me.RadioButtonGood.Checked = True
                Case 3
                    Me.RadioButtonSoSo.Checked = True
                Case 4
                    Me.RadioButtonBad.Checked = True
                Case 5
                    Me.RadioButtonVeryBad.Checked = True
                Case Else
                    Me.RadioButtonSoSo.Checked = True
            End Select
        End Set
    End Property

    Private Sub ButtonRate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonRate.Click
        Dim url As String = "http://www.vendor.example/reg/vote.php"
        Dim address As New Uri(url)

        Dim data As String = PackVoteData()

        Dim html As String = String.Empty
        Dim status As System.Net.HttpStatusCode
        ' After each failed try the user is asked: Cancel returns at once and Retry tries again,
        ' so at most three requests are made.
        For count As Integer = 1 To 3
            status = Core.NetHelper.Download(address, data, html)
            If status = Net.HttpStatusCode.OK Then Exit For

            If MsgBox(LocalizationManager.GetString("It is an error occurred during connection.\r\nCheck your internet connection."), _
                      MsgBoxStyle.Exclamation + MsgBoxStyle.RetryCancel) <> MsgBoxResult.Retry _
            Then Return
        Next

        ' Reached when the third try also failed after the user chose Retry, because the loop then
        ' ends without an OK status.
        If status <> Net.HttpStatusCode.OK Then
            MsgBox(LocalizationManager.GetString("It is an error occurred during connection.\r\nTry later, please."), _
                    MsgBoxStyle.Exclamation)

            Return
        End If

        ' Saved only after a successful reply, so a failed send leaves the earlier vote in place.
        DvRegistry.Vote = Me.RateValue

        Using form As New Core.FormHtml
            form.Text = LocalizationManager.GetString("Thank You!")
            form.HtmlText = html
            form.ShowDialog()
        End Using
    End Sub

    Private Function PackVoteData() As String
        Dim version As String
        With System.Reflection.Assembly.GetExecutingAssembly().GetName().Version
            version = String.Format(Globalization.CultureInfo.InvariantCulture, "{0}.{1}", .Major, .Minor)
        End With

        ' A missing install ID is created once and stored, so later votes from this install send
        ' the same ID.
        Dim voteid As String = DvRegistry.InstallID
        If String.IsNullOrEmpty(voteid) Then
            voteid = Guid.NewGuid.ToString()
            DvRegistry.InstallID = voteid
        End If

        Dim sb As New System.Text.StringBuilder()
        ' Each value is escaped and the pairs are joined with '&'; for example, version 2.1 and
        ' vote 2 give "version=2.1&voteid=…&vote=2&language=…".
        sb.AppendFormat("version={0}&", Uri.EscapeDataString(version))

        sb.AppendFormat("voteid={0}&", Uri.EscapeDataString(voteid))

        sb.AppendFormat("vote={0}&", Uri.EscapeDataString(Me.RateValue.ToString(Globalization.CultureInfo.InvariantCulture)))

        sb.AppendFormat("language={0}", Uri.EscapeDataString(LocalizationManager.CultureInfo.Name))

        Return sb.ToString()
    End Function
End Class
End Namespace
