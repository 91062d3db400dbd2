' Stand-in for VSTO's Microsoft.Office.Tools.Excel: the ApplicationFactory object, with the members the add-in calls.

Namespace Microsoft.Office.Tools.Excel

    Public Class ApplicationFactory

        Public Function GetRibbonFactory() As Global.Microsoft.Office.Tools.Ribbon.RibbonFactory
            Return Nothing
        End Function

    End Class

End Namespace
