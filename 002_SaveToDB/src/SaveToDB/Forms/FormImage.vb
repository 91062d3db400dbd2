' Image window that sets its title and hands the bytes to its picture box.
Namespace SaveToDB.Forms
Public Class FormImage

    Public Sub LoadPicture(caption As String, data() As Byte)
        Me.Text = caption
        Me.PictureBoxEx1.LoadPicture(data)
    End Sub


End Class
End Namespace
