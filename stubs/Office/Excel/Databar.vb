' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the Databar object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class Databar
        Inherits FormatCondition

        Public Property MaxPoint As ConditionValue

        Public Property MinPoint As ConditionValue

    End Class

End Namespace
