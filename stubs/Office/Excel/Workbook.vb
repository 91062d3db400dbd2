' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the Workbook object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class Workbook

        Public Sub Activate()
        End Sub

        Public Property ActiveSheet As Object

        Public Property Application As Application

        Public Property Charts As Sheets

        Public Property FullName As String

        Public Property IconSets As IconSets

        Public Property Name As String

        Public Property Names As Names

        Public Function NewWindow() As Window
            Return Nothing
        End Function

        Public Property Path As String

        Public Function PivotCaches() As PivotCaches
            Return Nothing
        End Function

        Public Property Sheets As Sheets

        Public Property Windows As Windows

        Public Property Worksheets As Sheets

    End Class

End Namespace
