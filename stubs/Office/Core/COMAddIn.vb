' Stand-in for Office's shared interop assembly (Microsoft.Office.Core): the COMAddIn object, with the members the add-in calls.

Namespace Microsoft.Office.Core

    Public Class COMAddIn

        Public Property [Object] As Object

    End Class

End Namespace
