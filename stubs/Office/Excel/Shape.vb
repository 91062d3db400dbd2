' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the Shape object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class Shape

        Public Sub Delete()
        End Sub

        Public Property FormControlType As XlFormControl

        Public Property TextFrame As TextFrame

        Public Property [Type] As Global.Microsoft.Office.Core.MsoShapeType

    End Class

End Namespace
