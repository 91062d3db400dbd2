Imports System.Globalization
Imports System.Reflection
Imports Galtario.Core
Imports SaveToDB.AppReg

Namespace SaveToDB.Forms
Friend Class FormAbout

    Private Sub Form_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        LocalizationManager.Load(Me)
        Text = LocalizationManager.GetString("About SaveToDB")

        AppReg.DbRegFunctions.RegInstallDate = AppReg.DbRegistry.InstallDate

        ' Set version
        Dim v As Version = Assembly.GetExecutingAssembly().GetName().Version
        LabelCopyrightAbout.Text =
            LabelCopyrightAbout.Text.Replace("X.X.X.X",
                                             String.Format(
                                                 CultureInfo.InvariantCulture, "{0}.{1}.{2}",
                                                 v.Major, v.Minor, v.MajorRevision))
        v = Nothing

        Dim daysLeft As Integer = AppReg.DbRegFunctions.GetDaysLeft()

        If AppReg.DbRegFunctions.IsCodeOK() Then
            Dim Name = DbRegRegistry.FirstName & " " & DbRegRegistry.LastName
            Dim Company = DbRegRegistry.Company
            Dim myPCode As New PCode(DbRegRegistry.ProductCode)
            ' Replace changes every "SaveToDB" in the label: 101 gives Enterprise, 102 Personal,
            ' and any other number Express.
            Select Case myPCode.Product
                Case 101
                    LabelCopyrightAbout.Text = LabelCopyrightAbout.Text.Replace("SaveToDB", "SaveToDB Enterprise")
                Case 102
                    LabelCopyrightAbout.Text = LabelCopyrightAbout.Text.Replace("SaveToDB", "SaveToDB Personal")
                Case Else
                    LabelCopyrightAbout.Text = LabelCopyrightAbout.Text.Replace("SaveToDB", "SaveToDB Express")
            End Select
            ' Argument {2} is a line break, so a blank line comes before the name and another
            ' before the company.
            LabelCopyrightExpire.Text = LocalizationManager.GetString("This copy is licensed to{2}{2}{0}{2}{2}{1}", Name, Company, vbNewLine)
        Else
            ' Only 0 and 1 get their own wording; any other value, such as 5, shows the count.
            If daysLeft = 0 Then
                LabelCopyrightExpire.Text = LocalizationManager.GetString("Trial period has expired")
            ElseIf daysLeft = 1 Then
                LabelCopyrightExpire.Text = LocalizationManager.GetString("Trial period expires today")
            Else
                LabelCopyrightExpire.Text = LocalizationManager.GetString("Trial period expires in {0} days", daysLeft)
            End If
        End If

        Dim culture = LocalizationManager.CultureInfo.TwoLetterISOLanguageName
        ' Only Russian swaps the logo; other languages keep the current image.
        If culture = "ru" Then
            PictureBoxLogo.Image = My.Resources.Resources.Logo_RU
        End If

    End Sub

    Private Sub ButtonOK_Click(sender As Object, e As EventArgs) Handles ButtonOK.Click
        Close()
    End Sub

End Class
End Namespace
