' Stand-in for Office's shared interop assembly (Microsoft.Office.Core): the _CommandBarButtonEvents_Event object, with the members the add-in calls.

Namespace Microsoft.Office.Core

    Public Interface _CommandBarButtonEvents_Event
        Event Click As _CommandBarButtonEvents_ClickEventHandler
    End Interface

    Public Delegate Sub _CommandBarButtonEvents_ClickEventHandler(Ctrl As CommandBarButton, ByRef CancelDefault As Boolean)

End Namespace
