' Stand-in for Office's shared interop assembly (Microsoft.Office.Core): the COMAddIn object, with the members the add-in calls.

Namespace Microsoft.Office.Core

    Public Class COMAddIn
        Public Property [Object] As Object

        Public Property ProgId As String

        Public Property Description As String

        Public Property Connect As Boolean = True
    End Class

End Namespace
