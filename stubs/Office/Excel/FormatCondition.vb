' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the FormatCondition object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>A conditional format of a sheet: what it applies to and what it keeps.</summary>
    Public Class FormatCondition
        Friend _Sheet As Worksheet
        Friend _Area As Area

        Public Sub Delete()
            _Sheet.FormatConditionList.Remove(Me)
        End Sub

        Public Property [Type] As Integer

        Public Property [Operator] As Integer

        Public Property Formula1 As String

        Public Property Formula2 As String

        Public Property Interior As New Interior

        Public Property Font As New Font

        Public Property Borders As New Borders

        Public Property NumberFormat As Object

        Public Property StopIfTrue As Boolean

        Public ReadOnly Property AppliesTo As Range
            Get
                Return New Range(_Sheet, {_Area})
            End Get
        End Property

        Public ReadOnly Property Priority As Integer
            Get
                Return _Sheet.FormatConditionList.IndexOf(Me) + 1
            End Get
        End Property

        Public Sub ModifyAppliesToRange(Range As Range)
            _Area = Range.First
        End Sub

        Public Sub SetFirstPriority()
            _Sheet.FormatConditionList.Remove(Me)
            _Sheet.FormatConditionList.Insert(0, Me)
        End Sub
    End Class

End Namespace
