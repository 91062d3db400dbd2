' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the IconSetCondition object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class IconSetCondition
        Inherits FormatCondition

        Public Property IconCriteria As IconCriteria

        Public Property IconSet As Object

        Public Property PercentileValues As Boolean

        Public Property ReverseOrder As Boolean

        Public Property ShowIconOnly As Boolean

    End Class

End Namespace
