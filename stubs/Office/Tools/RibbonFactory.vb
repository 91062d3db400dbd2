' Stand-in for VSTO's Microsoft.Office.Tools.Ribbon: the RibbonFactory object, with the members the add-in calls.

Namespace Microsoft.Office.Tools.Ribbon

    Public Class RibbonFactory
    End Class

End Namespace
