' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the Worksheet object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public MustInherit Class _Worksheet
        Public Sub Activate()
        End Sub

        Public Property Application As Application

        Public Property Cells As Range

        Public Property Columns As Range

        Public Sub Delete()
        End Sub

        Public Property ListObjects As ListObjects

        Public Property Name As String

        Public Property Names As Names

        Public Property PageSetup As PageSetup

        Public Property Parent As Object

        Public Function PivotTables(Optional Index As Object = Nothing) As Object
            Return Nothing
        End Function

        Public ReadOnly Property Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
            Get
                Return Nothing
            End Get
        End Property

        Public Property Rows As Range

        Public Sub [Select](Optional Replace As Object = Nothing)
        End Sub

        Public Property Shapes As Shapes

        Public Sub ShowAllData()
        End Sub

        Public Property Sort As Sort

        Public Property UsedRange As Range

        Public Property Visible As XlSheetVisibility

    End Class

    Public Class Worksheet
        Inherits _Worksheet
    End Class

End Namespace
