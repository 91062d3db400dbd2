' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the Validation object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class Validation

        Public Sub Add([Type] As XlDVType, Optional AlertStyle As Object = Nothing, Optional [Operator] As Object = Nothing, Optional Formula1 As Object = Nothing, Optional Formula2 As Object = Nothing)
        End Sub

        Public Sub Delete()
        End Sub

        Public Property ErrorMessage As String

        Public Property ErrorTitle As String

        Public Property Formula1 As String

        Public Property IgnoreBlank As Boolean

        Public Property InCellDropdown As Boolean

        Public Property InputMessage As String

        Public Property InputTitle As String

        Public Property [Operator] As Integer

        Public Property ShowError As Boolean

        Public Property ShowInput As Boolean

        Public Property [Type] As Integer

    End Class

End Namespace
