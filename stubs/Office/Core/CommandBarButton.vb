' Stand-in for Office's shared interop assembly (Microsoft.Office.Core): the CommandBarButton object, with the members the add-in calls.

Namespace Microsoft.Office.Core

    ''' <summary>A button; Execute clicks it, raising Click.</summary>
    Public Class CommandBarButton
        Inherits CommandBarControl
        Implements _CommandBarButtonEvents_Event

        Public Property FaceId As Integer

        Public Property State As Global.Microsoft.Office.Core.MsoButtonState

        Public Event Click As _CommandBarButtonEvents_ClickEventHandler Implements _CommandBarButtonEvents_Event.Click

        Public Overrides Sub Execute()
            Dim cancelDefault As Boolean = False
            RaiseEvent Click(Me, cancelDefault)
            If Not cancelDefault Then MyBase.Execute()
        End Sub
    End Class

End Namespace
