' Shows a rating dialog that lets the user pick one of five levels and posts the choice to a web
' endpoint. On load it preselects the last stored vote. PackVoteData builds a form-encoded body
' holding the version, install id, rating and culture. ButtonRate_Click sends that body with
' retries, and only on success stores the vote and shows the returned HTML.
Imports System.Net
Imports Galtario.Core

Namespace SaveToDB.Forms
Friend Class FormRate
   Private Sub Form_Load(sender As Object, e As EventArgs) Handles MyBase.Load
      ' Preselects the previously saved vote so that reopening the dialog shows the user's last
      ' answer.
      MyClass.RateValue = SaveToDB.AppReg.DbRegistry.Vote

      LocalizationManager.Load(Me)
   End Sub
   ''' <summary>
   ''' Maps the radio buttons to 1 (very good) through 5 (very bad). An unknown stored value, or no
   ''' checked button, is treated as 3.
   ''' </summary>
   Private Property RateValue As Integer
      Get
         Dim rate As Integer

         If RadioButtonVeryGood.Checked Then
            rate = 1
         ElseIf RadioButtonGood.Checked Then
            rate = 2
         ElseIf RadioButtonSoSo.Checked Then
            rate = 3
         ElseIf RadioButtonBad.Checked Then
            rate = 4
         ElseIf RadioButtonVeryBad.Checked Then
            rate = 5
         Else
            rate = 3
         End If
         Return rate
      End Get
      Set(value As Integer)
         Select Case value
            Case 1
               RadioButtonVeryGood.Checked = True
            Case 2
               RadioButtonGood.Checked = True
            Case 3
               RadioButtonSoSo.Checked = True
            Case 4
               RadioButtonBad.Checked = True
            Case 5
               RadioButtonVeryBad.Checked = True
            Case Else
               RadioButtonSoSo.Checked = True
         End Select
      End Set
   End Property
   Private Sub ButtonRate_Click(sender As Object, e As EventArgs) Handles ButtonRate.Click
      Dim url As String = "https://www.product.example/reg/vote.php"
      Dim voteUri As New Uri(url)
      Dim data As String = PackVoteData()
      Dim response As String = String.Empty
      Dim ret As HttpStatusCode
      Dim attempts As Integer

      ' Allows up to three sends. After each failure the user chooses Retry or Cancel, and Cancel
      ' leaves silently. Example: three failures with Retry each time raise attempts to 4, the
      ' loop ends, and the check below reports the error.
      attempts = 1
      Do
         ret = NetHelper.Download(voteUri, data, response)
         If ret = HttpStatusCode.OK Then
            Exit Do
         End If

         If MsgBox(LocalizationManager.GetString("It is an error occurred during connection.\r\nCheck your internet connection."),
                   MsgBoxStyle.RetryCancel Or MsgBoxStyle.Exclamation) <> MsgBoxResult.Retry Then
            Exit Sub
         End If

         attempts += 1
      Loop While attempts <= 3

      If ret <> HttpStatusCode.OK Then
         MsgBox(LocalizationManager.GetString("It is an error occurred during connection.\r\nTry later, please."),
                MsgBoxStyle.Exclamation)
         Exit Sub
      End If

      ' The vote is saved only after an OK response, so a failed send keeps the earlier value.
      SaveToDB.AppReg.DbRegistry.Vote = MyClass.RateValue

      Using htmlForm As New FormHtml
         htmlForm.Text = LocalizationManager.GetString("Thank You!")
         htmlForm.HtmlText = response
         htmlForm.ShowDialog()
      End Using
   End Sub
   Private Function PackVoteData() As String
      Dim ver As Version = Reflection.Assembly.GetExecutingAssembly.GetName.Version
      Dim versionText As String = String.Format(Globalization.CultureInfo.InvariantCulture, "{0}.{1}", ver.Major, ver.Minor)
      ver = Nothing
      Dim voteId As String = SaveToDB.AppReg.DbRegistry.InstallID
      ' The install id is generated once and persisted, so later votes from this installation
      ' reuse it.
      If String.IsNullOrEmpty(voteId) Then
         voteId = Guid.NewGuid().ToString()
         SaveToDB.AppReg.DbRegistry.InstallID = voteId
      End If

      ' Each value is escaped. The result looks like
      ' "version=5.2&voteid=<id>&vote=1&language=en-US".
      Dim sb As New Text.StringBuilder
      sb.AppendFormat("version={0}&", Uri.EscapeDataString(versionText))
      sb.AppendFormat("voteid={0}&", Uri.EscapeDataString(voteId))
      sb.AppendFormat("vote={0}&", Uri.EscapeDataString(MyClass.RateValue.ToString(Globalization.CultureInfo.InvariantCulture)))
      sb.AppendFormat("language={0}", Uri.EscapeDataString(LocalizationManager.CultureInfo.Name))

      Return sb.ToString
   End Function

End Class
End Namespace
