' Enumerates window sides; None is 0, the enum's default value.
Namespace TableViews
    Friend Enum WindowSide
        None = 0
        Right = 1
        Left = 2
        Top = 3
        Bottom = 4
    End Enum
End Namespace
