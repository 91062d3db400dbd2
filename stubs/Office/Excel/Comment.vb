' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the Comment object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>A cell's comment: its text, and the shape that shows it.</summary>
    Public Class Comment
        Public Property Shape As New Shape With {.TextFrame = New TextFrame}

        ''' <summary>Returns the text; with a value, sets it (from Start, or appended when Overwrite is False).</summary>
        Public Function Text(Optional Value As Object = Nothing, Optional Start As Object = Nothing, Optional Overwrite As Object = Nothing) As String
            Dim characters As Characters = Shape.TextFrame.Characters()
            If Not IsMissing(Value) Then
                characters.Text = If(Flag(Overwrite, True), "", characters.Text) & CStr(Value)
            End If
            Return characters.Text
        End Function
    End Class

End Namespace
