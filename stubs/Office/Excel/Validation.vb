' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the Validation object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>A data validation rule, shared by the cells Add gives it to until a range of them takes
    ''' its own copy.</summary>
    Public Class Validation
        Friend _Owner As Range

        ''' <summary>A copy of the rule that the owner's cells holding it hold from now on, so that what is
        ''' done to it acts on these cells only.</summary>
        Friend Function CopyFor(owner As Range) As Validation
            Dim copy As Validation = CType(MemberwiseClone(), Validation)
            copy._Owner = owner
            For Each key As Long In owner._Sheet.KeysIn(owner._Areas, False)
                If owner._Sheet.Grid(key).Validation Is Me Then owner._Sheet.Grid(key).Validation = copy
            Next
            Return copy
        End Function

        Public Sub Add([Type] As XlDVType, Optional AlertStyle As Object = Nothing, Optional [Operator] As Object = Nothing, Optional Formula1 As Object = Nothing, Optional Formula2 As Object = Nothing)
            Me.Type = [Type]
            If Not IsMissing(AlertStyle) Then Me.AlertStyle = CInt(AlertStyle)
            If Not IsMissing([Operator]) Then Me.Operator = CInt([Operator])
            Me.Formula1 = If(IsMissing(Formula1), Nothing, CStr(Formula1))
            Me.Formula2 = If(IsMissing(Formula2), Nothing, CStr(Formula2))
            For Each a As Area In _Owner._Areas
                For r As Integer = a.R1 To a.R2
                    For c As Integer = a.C1 To a.C2
                        _Owner._Sheet.EnsureCell(r, c).Validation = Me
                    Next
                Next
            Next
        End Sub

        Public Sub Delete()
            For Each key As Long In _Owner._Sheet.KeysIn(_Owner._Areas, False)
                _Owner._Sheet.Grid(key).Validation = Nothing
            Next
        End Sub

        Public Property AlertStyle As Integer = 1

        Public Property ErrorMessage As String

        Public Property ErrorTitle As String

        Public Property Formula1 As String

        Public Property Formula2 As String

        Public Property IgnoreBlank As Boolean = True

        Public Property InCellDropdown As Boolean = True

        Public Property InputMessage As String

        Public Property InputTitle As String

        Public Property [Operator] As Integer

        Public Property ShowError As Boolean = True

        Public Property ShowInput As Boolean = True

        Public Property [Type] As Integer
    End Class

End Namespace
