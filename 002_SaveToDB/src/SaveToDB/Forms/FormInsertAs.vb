' Dialog whose OK click records a pivot-table choice in IsPivotTable; the title-bar help button
' and F1 both open the same help topic.
Namespace SaveToDB.Forms
Public Class FormInsertAs

    Private Const TopicId As String = "1001"

    ''' <summary>
    ''' Only ever set to True, so it stays False unless the pivot option was checked when OK was
    ''' clicked.
    ''' </summary>
    Friend Property IsPivotTable As Boolean = False

    Private Sub ButtonOK_Click(sender As System.Object, e As System.EventArgs) Handles ButtonOK.Click
        If RadioButtonPivotTable.Checked Then
            IsPivotTable = True
        End If
    End Sub

    Private Sub Form_Load(sender As System.Object, e As System.EventArgs) Handles Me.Load
        Call Galtario.Core.LocalizationManager.Load(Me)
    End Sub

    Private Sub Form_HelpButtonClicked(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.HelpButtonClicked
        Call Galtario.Core.AppHelp.ShowHelp(Nothing, HelpNavigator.TopicId, TopicId)
        ' Cancelling suppresses the default context-help mode.
        e.Cancel = True
    End Sub

    Private Sub Form_HelpRequested(sender As Object, hlpevent As System.Windows.Forms.HelpEventArgs) Handles Me.HelpRequested
        Call Galtario.Core.AppHelp.ShowHelp(Nothing, HelpNavigator.TopicId, TopicId)
        hlpevent.Handled = True
    End Sub

End Class
End Namespace
