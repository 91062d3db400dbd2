' Decides whether the selected cell's text should go to the cell editor task pane, and with which
' value. GetCellEditorValue reads the cell and reports whether it holds multi-line text.
' ShowCellEditor uses that answer to open, keep or hide the pane, depending on whether the pane is
' hidden, floating or docked. It then passes the text to TaskPaneManager.
Imports System.Runtime.InteropServices
Imports Excel = Microsoft.Office.Interop.Excel
Imports SaveToDB.ErrorHandler
Imports SaveToDB.TaskPaneManager
Imports TableViews

Namespace SaveToDB
Public NotInheritable Class dbCellEditor

    Private Sub New()

    End Sub

    ''' <summary>
    ''' Returns True only for text that is not a formula and has a line feed after its first
    ''' character, and in that case value keeps the FormulaLocal text. For empty text or a formula,
    ''' value stays the FormulaLocal string; otherwise it is re-read as Value or Value2. For example
    ''' "a" &amp; vbLf &amp; "b" gives True, while "=A1" gives False with value "=A1".
    ''' </summary>
    Private Shared Function GetCellEditorValue(ByVal r As Excel.Range, ByRef value As Object) As Boolean
        If r Is Nothing Then Return False

        Dim strValue As String
        Try
            value = r.FormulaLocal
        Catch ex As COMException
            Try
                value = r.Value()
            Catch ex1 As COMException
                Try
                    value = r.Value2()
                Catch ex2 As COMException
                    Return False
                End Try
            End Try
        Catch ex As OutOfMemoryException
            Return False
        End Try
        If value Is Nothing Then Return False
        If Not TypeOf value Is String Then
            Try
                value = r.Value()
            Catch ex1 As COMException
                Try
                    value = r.Value2()
                Catch ex2 As COMException
                End Try
            End Try
            Return False
        End If

        strValue = CStr(value)
        If String.IsNullOrEmpty(strValue) Then Return False
        If strValue(0) = "="c Then Return False
        If strValue.IndexOf(ChrW(10)) > 0 Then Return True

        Try
            value = r.Value()
        Catch ex1 As COMException
            Try
                value = r.Value2()
            Catch ex2 As COMException
            End Try
        End Try
        Return False
    End Function


    Friend Shared Sub ShowCellEditor(ByVal r As Excel.Range, ByVal dbWorkbook As DbWorkbook)
        If Not DvOptions.ShowCellEditor Then Return
        If dbWorkbook Is Nothing Then
            If r Is Nothing Then Return
            dbWorkbook = DbApplication.GetDbWorkbook(CType(r.Worksheet.Parent, Excel.Workbook))
        End If

        Dim value As Object = Nothing
        ' A hidden pane opens only for multi-line text, and a floating pane closes otherwise. A
        ' docked pane always shows the value, and a multi-cell range yields an Array, which is
        ' blanked to Nothing.
        If Not dbWorkbook.CellEditorVisible Then
            If Not GetCellEditorValue(r, value) Then Return
        ElseIf dbWorkbook.CellEditorFloated Then
            If Not GetCellEditorValue(r, value) Then
                HideCellEditor(dbWorkbook)
                Return
            End If
        Else
            GetCellEditorValue(r, value)
            If TypeOf value Is Array Then value = Nothing
        End If

        TaskPaneManager.ShowCellEditor(dbWorkbook, CStr(value))

    End Sub

End Class
End Namespace
