' Stand-in for Office's shared interop assembly (Microsoft.Office.Core): the CommandBarButton object, with the members the add-in calls.

Namespace Microsoft.Office.Core

    Public Class CommandBarButton
        Inherits CommandBarControl
        Implements _CommandBarButtonEvents_Event

        Public Property FaceId As Integer

        Public Property State As Global.Microsoft.Office.Core.MsoButtonState

        Public Event Click As _CommandBarButtonEvents_ClickEventHandler Implements _CommandBarButtonEvents_Event.Click
    End Class

End Namespace
