Imports System.IO
Imports Microsoft.Office.Interop.Excel

''' <summary>
''' New workbooks for the data tests, saved under unique names: the add-in keys its state by
''' workbook name, and each test's Excel starts at Book1.
''' </summary>
Friend Module DataTestWorkbook

    ''' <summary>
    ''' The folder of the workbooks and of the files the tests export, kept empty: the save dialog
    ''' shows it, and a dialog listing thousands of files fails under Mono's X11 drawing.
    ''' </summary>
    Friend ReadOnly Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "savetodb-data")).FullName

    Friend Function AddSaved(app As Application) As Workbook
        Dim wb = app.Workbooks.Add()
        wb.SaveAs(Path.Combine(Folder, "data_" & Guid.NewGuid().ToString("N") & ".xlsx"))
        ' Only the name is wanted: the file goes again.
        File.Delete(wb.FullName)
        Return wb
    End Function

End Module
