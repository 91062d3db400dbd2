' Stand-in for Office's shared interop assembly (Microsoft.Office.Core): the IRibbonControl object, with the members the add-in calls.

Namespace Microsoft.Office.Core

    Public Interface IRibbonControl

        ReadOnly Property Id As String
        ReadOnly Property Tag As String

    End Interface

End Namespace
