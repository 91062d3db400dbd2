Imports System.IO
Imports Microsoft.Office.Interop.Excel

''' <summary>
''' New workbooks for the data tests, saved under unique names: the add-in keys its state by
''' workbook name, and each test's Excel starts at Book1.
''' </summary>
Friend Module DataTestWorkbook

    Friend Function AddSaved(app As Application) As Workbook
        Dim wb = app.Workbooks.Add()
        wb.SaveAs(Path.Combine(Path.GetTempPath(), "data_" & Guid.NewGuid().ToString("N") & ".xlsx"))
        Return wb
    End Function

End Module
