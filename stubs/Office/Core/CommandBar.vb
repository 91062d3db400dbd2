' Stand-in for Office's shared interop assembly (Microsoft.Office.Core): the CommandBar object, with the members the add-in calls.

Namespace Microsoft.Office.Core

    Public Class CommandBar
        Public Property Name As String

        Public Property Controls As New Global.Microsoft.Office.Core.CommandBarControls

        Public Function FindControl(Optional [Type] As Object = Nothing, Optional Id As Object = Nothing, Optional Tag As Object = Nothing, Optional Visible As Object = Nothing, Optional Recursive As Object = Nothing) As Global.Microsoft.Office.Core.CommandBarControl
            Return Controls.Find(Id, Tag)
        End Function
    End Class

End Namespace
