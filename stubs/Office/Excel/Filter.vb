' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the Filter object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class Filter

        Public Property Criteria1 As Object

        Public Property Criteria2 As Object

        Public Property [On] As Boolean

        Public Property [Operator] As XlAutoFilterOperator

    End Class

End Namespace
