Imports System.Security

Namespace Galtario.WebAuth
''' <summary>
''' Key material of the web credential store, filled a character at a time while the add-in
''' starts. It is held only as SecureString and never turned back into text here.
''' </summary>
Friend NotInheritable Class WebAuthSecurity
    Private Sub New()
    End Sub

    Friend Shared ReadOnly Salt As New SecureString()
    Friend Shared ReadOnly IV As New SecureString()
    Friend Shared ReadOnly Password As New SecureString()
    Friend Shared Iterations As Integer
    Friend Shared Property DataComplete As Boolean
End Class
End Namespace
