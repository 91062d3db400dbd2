' Stand-in for Office's shared interop assembly (Microsoft.Office.Core): the CommandBarPopup object, with the members the add-in calls.

Namespace Microsoft.Office.Core

    Public Class CommandBarPopup
        Inherits CommandBarControl

        Public Property Controls As New Global.Microsoft.Office.Core.CommandBarControls
    End Class

End Namespace
