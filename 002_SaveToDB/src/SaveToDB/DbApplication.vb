Imports Microsoft.Office.Interop

Namespace SaveToDB
''' <summary>
''' The add-in's per-workbook state, keyed by workbook name, as DvApplication does for TableViews.
''' </summary>
Friend NotInheritable Class DbApplication

    Private Shared DbWorkbooks As New Generic.Dictionary(Of String, DbWorkbook)(StringComparer.CurrentCultureIgnoreCase)

    Private Sub New()
    End Sub

    ''' <summary>
    ''' On a miss, entries of workbooks no longer open are dropped first, then this one is added.
    ''' The entry of a closed workbook of the same name is a miss.
    ''' </summary>
    Friend Shared Function GetDbWorkbook(ByVal wb As Excel.Workbook) As DbWorkbook
        Dim dbWb As DbWorkbook = Nothing
        If DbWorkbooks.TryGetValue(wb.Name, dbWb) Then
            If dbWb.Workbook Is wb Then Return dbWb
            WorkbookRemove(wb.Name)
        End If

        Dim lookup As New Generic.HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each w As Excel.Workbook In wb.Application.Workbooks
            lookup.Add(w.Name)
        Next
        For Each nm In DbWorkbooks.Keys.ToArray()
            If Not lookup.Contains(nm) Then WorkbookRemove(nm)
        Next
        WorkbookAdd(wb)
        Return DbWorkbooks(wb.Name)
    End Function

    Friend Shared Function GetDbWorkbooks() As IEnumerable(Of DbWorkbook)
        Return DbWorkbooks.Values.ToArray()
    End Function

    Friend Shared Sub WorkbookAdd(ByVal wb As Excel.Workbook)
        If Not DbWorkbooks.ContainsKey(wb.Name) Then
            DbWorkbooks.Add(wb.Name, New DbWorkbook(wb))
        End If
    End Sub

    Friend Shared Sub WorkbookRemove(ByVal name As String)
        DbWorkbooks.Remove(name)
    End Sub

    Friend Shared Sub WorkbookRename(ByVal wb As Excel.Workbook, ByVal oldName As String)
        Dim dbWb As DbWorkbook = DbWorkbooks.Item(oldName)
        DbWorkbooks.Add(wb.Name, dbWb)
        DbWorkbooks.Remove(oldName)
    End Sub

End Class
End Namespace
