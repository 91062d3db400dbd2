Imports System.IO
Imports Microsoft.Office.Interop.Excel
Imports SaveToDB
Imports Stubs.WebService

''' <summary>
''' Tables from web and text sources, inserted and saved through the add-in's automation object
''' (AddInUtilities) with the add-in started as ThisAddIn starts it, against the web service stand-in.
''' </summary>
<Collection("Database")>
Public Class WebSourceTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own Excel application and
    ''' add-in.
    ''' </summary>
    Private ReadOnly App As New Application()
    Private ReadOnly AddIn As New ThisAddIn(App)
    Private ReadOnly Utilities As AddInUtilities

    ''' <summary>
    ''' OnStartup runs before GetAutomationObject. Every test calls through this AddInUtilities
    ''' object.
    ''' </summary>
    Public Sub New()
        AddIn.OnStartup()
        Utilities = CType(AddIn.GetAutomationObject(), AddInUtilities)
    End Sub

    ''' <summary>
    ''' Workbooks are closed without saving before the add-in shuts down.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each wb As Workbook In App.Workbooks.Cast(Of Workbook).ToArray()
            wb.Close(False)
        Next
        AddIn.OnShutdown()
    End Sub

    ''' <summary>The first sheet of a new workbook that has the add-in enabled.</summary>
    Private Function NewSheet() As Worksheet
        ' The add-in's sheets are inserted into the new workbook before its first worksheet is
        ' returned.
        Dim wb = DataTestWorkbook.AddSaved(App)
        DbSheets.Insert(wb)
        Return CType(wb.Worksheets(1), Worksheet)
    End Function

    ''' <summary>The column of the table's values under the header, as text.</summary>
    Private Shared Function ColumnValues(lo As ListObject, header As String) As String
        ' The column is located by its header, each body row is read through DataBodyRange, and
        ' the values are joined with "|". For example, the JSON products give "Apple|Pear|Plum".
        Dim column = lo.ListColumns(header).Index
        Return String.Join("|", Enumerable.Range(1, lo.ListRows.Count).Select(Function(r) CStr(CType(lo.DataBodyRange.Cells(r, column), Range).Value)))
    End Function

    <Fact>
    Public Sub InsertsTableFromJsonUrl()
        Using service As New WebService()
            Dim ws = NewSheet()
            ' With no connection, the full URL is the command text and "HTTP" is the type.
            Assert.True(Utilities.InsertConnectedListObject(ws.Range("B3"), Nothing, service.Url & "/json/products", "HTTP"), Utilities.LastResultMessage)
            Assert.Equal("Apple|Pear|Plum", ColumnValues(ws.ListObjects(1), "Name"))
        End Using
    End Sub

    <Fact>
    Public Sub InsertsTableFromCsvFile()
        Dim fileName = Path.Combine(Path.GetTempPath(), "websource-" & Guid.NewGuid().ToString("N") & ".csv")
        ' The file is semicolon-separated, and the quotes keep "Apple; red" as one Name value.
        File.WriteAllLines(fileName, {"ID;Name;Price", "1;""Apple; red"";1.5", "2;Pear;2"})
        Try
            Dim ws = NewSheet()
            ' The file path serves as both the connection and the command text.
            Assert.True(Utilities.InsertConnectedListObject(ws.Range("B3"), fileName, fileName, "TEXT"), Utilities.LastResultMessage)
            Assert.Equal("Apple; red|Pear", ColumnValues(ws.ListObjects(1), "Name"))
            Assert.Equal("1.5|2", ColumnValues(ws.ListObjects(1), "Price"))
        Finally
            File.Delete(fileName)
        End Try
    End Sub

    ''' <summary>A text file named with a parameter is named from its current value on each load.</summary>
    <Fact>
    Public Sub TextFileNameTakesItsParameter()
        ' Two files differ only in their suffix. The template's default "a" picks the first file,
        ' holding Apple, at insert.
        Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "i23_" & Guid.NewGuid().ToString("N"))).FullName
        File.WriteAllLines(Path.Combine(folder, "sales_a.csv"), {"Name", "Apple"})
        File.WriteAllLines(Path.Combine(folder, "sales_b.csv"), {"Name", "Pear"})
        Try
            Dim ws = NewSheet()
            Assert.True(Utilities.InsertConnectedListObject(ws.Range("B3"), Nothing, Path.Combine(folder, "sales_{Region=a}.csv"), "TEXT"), Utilities.LastResultMessage)
            ' Changing Region and reloading reads the other file. CommandText then returns the
            ' path expanded with the current value, not the template.
            Utilities.ParameterValue(ws.ListObjects(1), "Region") = "b"
            Assert.True(Utilities.Load(ws.ListObjects(1)), Utilities.LastResultMessage)
            Assert.Equal("Pear", ColumnValues(ws.ListObjects(1), "Name"))
            Assert.Equal(Path.Combine(folder, "sales_b.csv"), Utilities.CommandText(ws.ListObjects(1)))
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Theory>
    <InlineData("3")>
    <InlineData("4")>
    Public Sub ODataChangesAndNewRowsAreSaved(version As String)
        Using service As New WebService()
            Dim ws = NewSheet()
            ' "URL;" plus the service root is the connection, the entity set name Products is the
            ' command text, and ENTITYSET is the type. The Theory runs it against both /odata3 and
            ' /odata4.
            Assert.True(Utilities.InsertConnectedListObject(ws.Range("B3"), "URL;" & service.Url & "/odata" & version, "Products", "ENTITYSET"), Utilities.LastResultMessage)
            Dim lo = ws.ListObjects(1)

            ' Every edited range is handed to DbChangeCache.Update before Save is called.
            Dim changed = CType(lo.DataBodyRange.Cells(1, lo.ListColumns("Name").Index), Range)
            changed.Value = "Quince"
            DbChangeCache.Update(lo, changed)
            ' A row is appended with Name and Price set and ID left empty. The service's list then
            ' ends with Kiwi at index 3, priced 4.
            Dim added = lo.ListRows.Add().Range
            CType(added.Cells(1, lo.ListColumns("Name").Index), Range).Value = "Kiwi"
            CType(added.Cells(1, lo.ListColumns("Price").Index), Range).Value = 4.0
            DbChangeCache.Update(lo, added)

            Assert.True(Utilities.Save(lo), Utilities.LastResultMessage)
            ' The edited first row stays in place and the new row comes last.
            Assert.Equal({"Quince", "Pear", "Plum", "Kiwi"}, service.Products(version).Select(Function(p) CStr(p("Name"))))
            Assert.Equal(4.0, CDbl(service.Products(version)(3)("Price")))
        End Using
    End Sub

    ''' <summary>Text in an OData table's integer key column makes the save fail with its message.</summary>
    <Fact>
    Public Sub ODataValueOfTheWrongTypeFailsTheSave()
        Using service As New WebService()
            Dim ws = NewSheet()
            Assert.True(Utilities.InsertConnectedListObject(ws.Range("B3"), "URL;" & service.Url & "/odata4", "Products", "ENTITYSET"), Utilities.LastResultMessage)
            Dim lo = ws.ListObjects(1)
            ' Text goes into the integer key column. Save returns False, and its message names the
            ' column as "ID: ".
            Dim changed = CType(lo.DataBodyRange.Cells(1, lo.ListColumns("ID").Index), Range)
            changed.Value = "abc"
            DbChangeCache.Update(lo, changed)

            Assert.False(Utilities.Save(lo))
            Assert.Contains("ID: ", Utilities.LastResultMessage)
        End Using
    End Sub

End Class
