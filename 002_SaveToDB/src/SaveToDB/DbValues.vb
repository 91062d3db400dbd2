Imports Excel = Microsoft.Office.Interop.Excel

Namespace SaveToDB

    ''' <summary>
    ''' Keeps the value lists and last values of parameters and ribbon fields in the workbook.
    ''' </summary>
    Friend NotInheritable Class DbValues

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Stores the list and default value of each input parameter or field that has one, and
        ''' drops the stored list of one that has none left.
        ''' </summary>
        Friend Shared Sub Save(ByVal info As DbConnectedObjectInfo)
            For Each field In info.CommandFields
                If Not field.IsInputParameter Then Continue For
                If field.Values.Count > 0 OrElse field.DefaultValue IsNot Nothing Then
                    DbSaver.SaveValues(info, field, field.DefaultValue, field.Values)
                ElseIf DbSaver.HasValues(info, field) Then
                    DbSaver.ClearValues(info, field)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Stores the values of every connected table of the workbook.
        ''' </summary>
        Friend Shared Sub Save(ByVal wb As Excel.Workbook)
            For Each sd In DbListObjects.GetListObjects(wb)
                Save(sd)
            Next
        End Sub

    End Class

End Namespace
