' Stand-in for VSTO's Microsoft.Office.Tools: the CustomTaskPane object, with the members the add-in calls.

Namespace Microsoft.Office.Tools

    Public Class CustomTaskPane

        Public Property DockPosition As Global.Microsoft.Office.Core.MsoCTPDockPosition

        Public Property Height As Integer

        Public Property Title As String

        Public Property Visible As Boolean

        Public Property Width As Integer

    End Class

End Namespace
