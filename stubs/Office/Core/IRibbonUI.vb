' Stand-in for Office's shared interop assembly (Microsoft.Office.Core): the IRibbonUI object, with the members the add-in calls.

Namespace Microsoft.Office.Core

    Public Interface IRibbonUI

        Sub ActivateTabQ(ControlID As String, [Namespace] As String)
        Sub InvalidateControl(ControlID As String)

    End Interface

End Namespace
