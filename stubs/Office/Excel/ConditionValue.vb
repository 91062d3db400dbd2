' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the ConditionValue object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class ConditionValue

        Public Sub Modify(newtype As XlConditionValueTypes, Optional newvalue As Object = Nothing)
        End Sub

    End Class

End Namespace
