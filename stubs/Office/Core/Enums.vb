' Stand-in for Office's shared interop assembly (Microsoft.Office.Core): the enumerations the add-in uses, with the members it names and their values.

Namespace Microsoft.Office.Core

    Public Enum MsoButtonState
        msoButtonDown = -1
    End Enum

    Public Enum MsoCTPDockPosition
        msoCTPDockPositionLeft = 0
        msoCTPDockPositionTop = 1
        msoCTPDockPositionRight = 2
        msoCTPDockPositionBottom = 3
        msoCTPDockPositionFloating = 4
    End Enum

    Public Enum MsoControlType
        msoControlButton = 1
        msoControlPopup = 10
    End Enum

    Public Enum MsoShapeType
        msoFormControl = 8
    End Enum

End Namespace
