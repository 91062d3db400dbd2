' Shows the list editor task pane for a single selected cell whose choices come from an Excel list
' validation or from a table's selection-list formulas. CheckWorksheetHasValidation must run for
' the sheet first, because it caches the validated cells that GetValidationListFormula checks
' against; while that cache is Nothing, only table formulas apply. ShowListEditor resolves the
' formula, reads the cell value, gets the choices from dbValidation and hands them to
' TaskPaneManager. ResetValidationLists drops cached choice lists tied to a table or its sheet.
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports Excel = Microsoft.Office.Interop.Excel
Imports SaveToDB.ErrorHandler
Imports SaveToDB.TaskPaneManager
Imports TableViews

Namespace SaveToDB
Public NotInheritable Class dbListEditor

    Private Sub New()

    End Sub

    ' Keep a pointer to the range where validation is used
    Private Shared ValidationCells As Excel.Range

    ''' <summary>
    ''' Events and alerts are switched off around SpecialCells and restored only if they were on.
    ''' SpecialCells raises a COMException when the sheet has no validated cells, which leaves the
    ''' cache Nothing.
    ''' </summary>
    Friend Shared Sub CheckWorksheetHasValidation(ByVal ws As Excel.Worksheet)
        If ws Is Nothing Then
            ValidationCells = Nothing
            Return
        End If

        Dim xlApp As Excel.Application = ws.Application
        Dim eventsEnabled As Boolean = xlApp.EnableEvents
        Dim displayAlerts As Boolean = xlApp.DisplayAlerts

        If eventsEnabled Then xlApp.EnableEvents = False
        If displayAlerts Then xlApp.DisplayAlerts = False

        Try
            ValidationCells = ws.Cells.SpecialCells(Excel.XlCellType.xlCellTypeAllValidation)
        Catch ex As COMException
            ValidationCells = Nothing
        Finally
            If eventsEnabled Then xlApp.EnableEvents = eventsEnabled
            If displayAlerts Then xlApp.DisplayAlerts = displayAlerts
        End Try

    End Sub

    Friend Shared Function GetValidationListFormula(ByVal r As Excel.Range) As String

        If ValidationCells Is Nothing Then Return Nothing

        Dim xlApp As Excel.Application = r.Application
        Try
            ' The Intersect test against the cached range avoids reading Validation on cells that
            ' have no rule.
            If xlApp.Intersect(r, ValidationCells) Is Nothing Then Return Nothing
            Dim val As Excel.Validation = r.Validation
            If val.Type <> Excel.XlDVType.xlValidateList Then Return Nothing
            Return val.Formula1
        Catch ex As COMException
            Return Nothing
        End Try

    End Function

    Friend Shared Sub ShowListEditor(ByVal r As Excel.Range, ByVal dbWorkbook As DbWorkbook, ByVal sd As DbListObject)

        If Not DvOptions.ShowListEditor OrElse r Is Nothing Then Return
        If dbWorkbook Is Nothing Then

            dbWorkbook = DbApplication.GetDbWorkbook(CType(r.Worksheet.Parent, Excel.Workbook))
            If dbWorkbook Is Nothing Then Return

        End If

        If r.Cells.Count > 1 Then
            If dbWorkbook.ListEditorVisible Then HideListEditor(dbWorkbook)
            Return
        End If

        Dim formula As String = GetValidationListFormula(r)
        If String.IsNullOrEmpty(formula) Then
            If sd Is Nothing Then
                Dim xlTable As Excel.ListObject = r.ListObject
                If xlTable IsNot Nothing Then sd = DbListObjects.GetDbListObject(xlTable)
            End If

            If sd IsNot Nothing AndAlso sd.SelectionListFormulas.Count > 0 Then

                ' Converts the sheet column to a 1-based table column: a table starting in column
                ' C (3) with the cell in E (5) gives 5 - 3 + 1 = 3.
                Dim cIndex As Integer = r.Column - sd.ListObject.Range.Column + 1
                Dim ColName As String = sd.ListObject.ListColumns(cIndex).Name
                Dim tr As String = Nothing
                ' SelectionListFormulas is keyed by the translated header when a translation
                ' exists, otherwise by the column name.
                If Not sd.HeaderTranslations.TryGetValue(ColName, tr) Then tr = ColName

                sd.SelectionListFormulas.TryGetValue(tr, formula)

            End If
        End If

        Dim value As Object = Nothing
        If String.IsNullOrEmpty(formula) Then
            ' not validated with list --> hide ListEditor if shown at all
            If dbWorkbook.ListEditorVisible Then HideListEditor(dbWorkbook)
            Return
        End If

        ' A hidden pane opens only when the value can be read, a floating pane closes on a read
        ' failure, and a docked pane is refreshed regardless.
        If Not dbWorkbook.ListEditorVisible Then
            If Not GetListEditorValue(r, value) Then Return
        ElseIf dbWorkbook.ListEditorFloated Then
            If Not GetListEditorValue(r, value) Then
                HideListEditor(dbWorkbook)
                Return
            End If
        Else
            GetListEditorValue(r, value)
        End If

        Dim validationlist As BindingList(Of Object) = dbValidation.GetValidationValues(dbWorkbook, formula)
        TaskPaneManager.ShowListEditor(dbWorkbook, CStr(value), formula, validationlist)

    End Sub

    Private Shared Function GetListEditorValue(ByVal r As Excel.Range, ByRef value As Object) As Boolean
        Try
            value = r.Value
        Catch ex As COMException
            Return False
        End Try
        Return True
    End Function

    Friend Shared Sub ResetValidationLists(ByVal sd As DbListObject)
        ' Delete all formulas of the table and its sheet from FormulaValidationValues
        Dim sTableName As String = Chr(34) & sd.Name & "["
        Dim sSheetName As String = sd.Worksheet.Name
        ' Keys are copied to an array first so that removing entries does not disturb the
        ' enumeration. A key matches when it contains the quoted table name followed by "[", or
        ' the sheet name, at any position after the first character.
        For Each key As String In sd.DbWorkbook.FormulaValidationValues.Keys.ToArray
            If key.IndexOf(sTableName, StringComparison.Ordinal) > 0 OrElse key.IndexOf(sSheetName, StringComparison.Ordinal) > 0 Then
                sd.DbWorkbook.FormulaValidationValues.Remove(key)
            End If
        Next
    End Sub

End Class
End Namespace
