' Dialog for naming a table view, offering existing names in an editable drop-down. Callers set
' ViewNames, ViewName and RenameMode before showing it, then read ViewName. OK stays disabled
' while the text is empty or whitespace.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Windows.Forms
Imports Galtario.Core

Namespace TableViews.Forms
Friend Class FormSaveViewAs

    ''' <summary>
    ''' Set this before the form loads, because the title is swapped only in Form_Load.
    ''' </summary>
    Friend RenameMode As Boolean = False

    Friend WriteOnly Property ViewNames As IList(Of String)
        Set(value As IList(Of String))
            ' Binding a list can select its first item and replace earlier text, so assign
            ' ViewName after ViewNames.
            ComboBoxName.DataSource = value
        End Set
    End Property

    Friend Property ViewName As String
        Get
            Return ComboBoxName.Text
        End Get
        Set(value As String)
            ComboBoxName.Text = value
        End Set
    End Property

    Private Sub Form_Load(sender As Object, e As EventArgs) Handles Me.Load
        LocalizationManager.Load(Me)

        If RenameMode Then
            Me.Text = LocalizationManager.GetString("Rename Table View")
        End If

        UpdateButtons()

    End Sub

    Private Sub ComboBoxName_TextUpdate(sender As Object, e As EventArgs) Handles ComboBoxName.TextUpdate
        UpdateButtons()
    End Sub

    Private Sub ComboBoxName_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBoxName.SelectedIndexChanged
        UpdateButtons()
    End Sub

    ''' <summary>
    ''' Runs on load and on each edit or selection, so typing or picking a name re-enables OK.
    ''' </summary>
    Private Sub UpdateButtons()
        ButtonOK.Enabled = Not String.IsNullOrWhiteSpace(ComboBoxName.Text)
    End Sub

    Private Sub Form_HelpButtonClicked(sender As Object, e As CancelEventArgs) Handles Me.HelpButtonClicked
        AppHelp.ShowHelp(Nothing, HelpNavigator.TopicId, "1100")
        ' Cancelling keeps the form from entering help-cursor mode after the topic opens.
        e.Cancel = True
    End Sub

    Private Sub Form_HelpRequested(sender As Object, hlpevent As HelpEventArgs) Handles Me.HelpRequested
        AppHelp.ShowHelp(Nothing, HelpNavigator.TopicId, "1100")
        ' Marking it handled stops the request from passing on to the parent control.
        hlpevent.Handled = True
    End Sub

End Class
End Namespace
