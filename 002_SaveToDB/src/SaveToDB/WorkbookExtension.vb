Imports System.Runtime.CompilerServices
Imports Microsoft.Office.Interop.Excel

Namespace SaveToDB
Friend Module WorkbookExtension
    ''' <summary>
    ''' True when the workbook holds the add-in's data sheet, as AddInGlobal.AddInEnabled.
    ''' </summary>
    <Extension()>
    Friend Function AddInEnabled(ByVal wb As Workbook) As Boolean
        Return AddInGlobal.AddInEnabled(wb)
    End Function
End Module
End Namespace
