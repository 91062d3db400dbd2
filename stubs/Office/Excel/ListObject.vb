' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the ListObject object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class ListObject

        Public Property Application As Application

        Public Property AutoFilter As AutoFilter

        Public Property DataBodyRange As Range

        Public Sub Delete()
        End Sub

        Public Property DisplayName As String

        Public Property HeaderRowRange As Range

        Public Property InsertRowRange As Range

        Public Property ListColumns As ListColumns

        Public Property ListRows As ListRows

        Public Property Name As String

        Public Property Parent As Object

        Public Property QueryTable As QueryTable

        Public Property Range As Range

        Public Property ShowHeaders As Boolean

        Public Property ShowTableStyleColumnStripes As Boolean

        Public Property ShowTableStyleFirstColumn As Boolean

        Public Property ShowTableStyleLastColumn As Boolean

        Public Property ShowTableStyleRowStripes As Boolean

        Public Property ShowTotals As Boolean

        Public Property Sort As Sort

        Public Property SourceType As XlListObjectSourceType

        Public Property TableStyle As Object

        Public Property TotalsRowRange As Range

        Public Sub Unlink()
        End Sub

    End Class

End Namespace
