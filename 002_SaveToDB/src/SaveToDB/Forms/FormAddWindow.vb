Namespace SaveToDB.Forms
''' <summary>
''' Where a handler shows its target sheet: in the same window, or in a new window on a side.
''' </summary>
Friend NotInheritable Class FormAddWindow
    Private Sub New()
    End Sub

    ''' <summary>The values match TableViews.WindowSide.</summary>
    Friend Enum DbWindowType
        SameWindow = 0
        Right = 1
        Left = 2
        Top = 3
        Bottom = 4
    End Enum
End Class
End Namespace
