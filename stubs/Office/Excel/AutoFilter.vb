' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the AutoFilter object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class AutoFilter

        Public Sub ApplyFilter()
        End Sub

        Public Property Filters As Filters

        Public Sub ShowAllData()
        End Sub

    End Class

End Namespace
