Imports System.Globalization
Imports System.Reflection
Imports System.Windows.Forms
Imports Galtario.Core

Namespace TableViews.Forms
Friend Class FormDvAbout

  Private Sub Form_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    LocalizationManager.Load(Me)

    Dim Version As Version = Assembly.GetExecutingAssembly.GetName.Version
    LabelCopyrightAbout.Text = LabelCopyrightAbout.Text.Replace("X.X.X.X", String.Format(CultureInfo.InvariantCulture, "{0}.{1}", Version.Major, Version.Minor))
    Version = Nothing

    ' Any other language keeps the English logo set in the designer.
    Select Case LocalizationManager.CultureInfo.TwoLetterISOLanguageName
      ' The language is taken from LocalizationManager's culture, not from the thread's UI
      ' culture.
      Case "ru" : PictureBoxLogo.Image = My.Resources.Resources.tableviews_logo_ru
    End Select
  End Sub

  Private Sub ButtonOK_Click(sender As System.Object, e As System.EventArgs) Handles ButtonOK.Click
    Close()
  End Sub

End Class
End Namespace
