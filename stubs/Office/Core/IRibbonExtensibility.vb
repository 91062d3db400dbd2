' Stand-in for Office's shared interop assembly (Microsoft.Office.Core): the IRibbonExtensibility object, with the members the add-in calls.

Namespace Microsoft.Office.Core

    Public Interface IRibbonExtensibility

        Function GetCustomUI(RibbonID As String) As String

    End Interface

End Namespace
