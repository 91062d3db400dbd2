Namespace SaveToDB
Public Class TaskPartImage

  ''' <summary>
  ''' Empties the part by removing the shown image from the picture box.
  ''' </summary>
  Public Overrides Sub Clear()
    PictureBoxEx1.Image = Nothing
  End Sub

  Public Sub LoadPicture(ByVal data As Byte())
    PictureBoxEx1.LoadPicture(data)
  End Sub
  Public Sub LoadPicture(ByVal url As String)
    PictureBoxEx1.LoadPicture(url)
  End Sub

  ''' <summary>
  ''' Each time this part's Dock changes, the picture box takes the same value, so the two always
  ''' dock alike.
  ''' </summary>
  Private Sub TaskPanePartImage_DockChanged(sender As Object, e As EventArgs) Handles Me.DockChanged
    PictureBoxEx1.Dock = Dock
  End Sub

End Class
End Namespace
