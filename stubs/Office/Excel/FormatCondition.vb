' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the FormatCondition object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class FormatCondition

        Public Sub Delete()
        End Sub

        Public Property Formula1 As String

        Public Property Interior As Interior

        Public Property StopIfTrue As Boolean

    End Class

End Namespace
