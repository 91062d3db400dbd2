' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the Name object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class Name

        Public Sub Delete()
        End Sub

        Public Property Name As String

        Public Property RefersTo As Object

        Public Property RefersToRange As Range

    End Class

End Namespace
