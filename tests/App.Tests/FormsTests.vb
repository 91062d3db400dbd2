Imports System.Data
Imports System.IO
Imports WinForms = System.Windows.Forms
Imports Galtario.ConnectionWizard
Imports Galtario.Core
Imports Microsoft.Office.Interop.Excel
Imports SaveToDB
Imports SaveToDB.Forms
Imports TableViews
Imports TableViews.Forms

''' <summary>
''' Each form the ribbon opens, made and set as its caller makes and sets it, with the add-in started
''' and a workbook holding a connected PostgreSQL table: it shows without an error, has its controls
''' and closes. Shown non-modal, as a modal dialog would wait for a user.
''' </summary>
<Collection("Database")>
Public Class FormsTests
    Implements IDisposable

    ''' <summary>
    ''' The database host comes from SAVETODB_TEST_HOST when that variable is set, else the loopback
    ''' address.
    ''' </summary>
    Private Shared ReadOnly Host As String = If(Environment.GetEnvironmentVariable("SAVETODB_TEST_HOST"), "127.0.0.1")
    ''' <summary>
    ''' ODBC connection string with Excel's ODBC; prefix, to the savetodb database on port 5432 of
    ''' Host; InsertConnectedListObject binds the table to it.
    ''' </summary>
    Private Shared ReadOnly ConnectionText As String = "ODBC;DRIVER={PostgreSQL Unicode};SERVER=" & Host & ";PORT=5432;DATABASE=savetodb;UID=savetodb;PWD=savetodb;"

    ''' <summary>
    ''' xUnit makes a new FormsTests for each test, so each test gets its own Excel Application,
    ''' add-in and workbook, and Dispose closes them.
    ''' </summary>
    Private ReadOnly App As New Microsoft.Office.Interop.Excel.Application()
    Private ReadOnly AddIn As New ThisAddIn(App)
    Private ReadOnly Book As Workbook
    Private ReadOnly Table As DbListObject

    ''' <summary>Starts the add-in and inserts fm_items at A1 of a new workbook.</summary>
    Public Sub New()
        ' Before each test the setup script runs, then fm_items is dropped and made again with two
        ' rows, so every test sees the same ids 1 and 2.
        WizardTests.Execute("PostgreSQL Unicode", File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Sql", "postgresql.sql")) &
            ";DROP TABLE IF EXISTS fm_items;CREATE TABLE fm_items (id int PRIMARY KEY, name varchar(20));INSERT INTO fm_items VALUES (1, 'apple'), (2, 'pear')")
        ' The cache is cleared before OnStartup, so the add-in starts without what an earlier test
        ' in the same process left in it.
        DbLoader.ClearCache()
        AddIn.OnStartup()
        Book = App.Workbooks.Add()
        ' Saving gives the workbook a path, which FormConnect's InitialDirectory takes from
        ' Book.Path; the GUID keeps the name from meeting a file an earlier run left in the temp
        ' folder.
        Book.SaveAs(Path.Combine(Path.GetTempPath(), "Forms" & Guid.NewGuid().ToString("N") & ".xlsx"))
        Dim ws = CType(Book.Worksheets(1), Worksheet)
        ' The table is inserted at A1 as a connected list object; if that fails,
        ' DbLoader.LastMessage becomes the assertion's message.
        Assert.True(New AddInUtilities().InsertConnectedListObject(ws.Range("A1"), ConnectionText, "public.fm_items", "TABLE"), DbLoader.LastMessage)
        Table = DbListObjects.GetDbListObject(ws.ListObjects(1))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' ToArray copies the workbooks first, as closing one changes the collection being walked;
        ' False closes without saving, and the add-in shuts down only after the workbooks are
        ' closed.
        For Each wb As Workbook In App.Workbooks.Cast(Of Workbook).ToArray()
            wb.Close(False)
        Next
        AddIn.OnShutdown()
    End Sub

    ''' <summary>The form as its caller makes it, with what the caller sets.</summary>
    Private Function NewForm(name As String) As WinForms.Form
        Dim ws = CType(Book.Worksheets(1), Worksheet)
        ' Each case sets only the properties its caller sets; any name not listed, FormConnect
        ' among them, falls to Case Else.
        Select Case name
            Case "FormOptions"
                Return New FormOptions With {.Application = App, .ActiveDbWorkbook = DbApplication.GetDbWorkbook(Book), .StartTab = 1}
            Case "FormParameters"
                Return New FormParameters With {.BaseConnectionInfo = Table, .DisableEsc = False}
            Case "FormParameterEditor"
                ' The parameter is the table's id column, an integer with the two values the table
                ' holds.
                Return New FormParameterEditor With {.ParameterName = "id", .ExcelDataType = Galtario.Data.DbExcelType.Integer, .Items = New List(Of String) From {"1", "2"}}
            Case "FormSaveLoad"
                Return New FormSaveLoad With {.DialogMode = FormSaveLoad.FormSaveLoadMode.Save, .Workbook = Book}
            Case "FormTableFormats"
                Return New FormTableFormats With {.Application = App}
            Case "FormWorkbookInfo"
                Return New FormWorkbookInfo With {.Application = App}
            Case "FormInsertAs" : Return New FormInsertAs()
            Case "FormAbout" : Return New FormAbout()
            Case "FormRate" : Return New FormRate()
            Case "FormImage"
                Dim form As New FormImage With {.Text = "image", .ShowInTaskbar = True}
                Using bitmap As New Drawing.Bitmap(2, 2), stream As New MemoryStream()
                    bitmap.Save(stream, Drawing.Imaging.ImageFormat.Png)
                    form.LoadPicture("image", stream.ToArray())
                End Using
                Return form
            Case "FormTableViews"
                ' FormTableViews and FormSaveViewAs both wrap the same ListObject at A1 in a
                ' DvListObject.
                Return New FormTableViews With {.Workbook = Book, .ListObject = New DvListObject(ws.ListObjects(1))}
            Case "FormSaveViewAs"
                Return New FormSaveViewAs With {.ViewNames = DvApp.GetViews(New DvListObject(ws.ListObjects(1))), .ViewName = ""}
            Case "FormDvAbout" : Return New FormDvAbout()
            Case "FormDvRate" : Return New FormDvRate()
            Case "FormCalendar" : Return New FormCalendar With {.Target = ws.Range("D2")}
            Case "FormGrid"
                Dim data As New DataTable()
                data.Columns.Add("id", GetType(Integer))
                data.Columns.Add("name", GetType(String))
                data.Rows.Add(1, "apple")
                Return New FormGrid With {.Text = "grid", .ShowInTaskbar = True, .StatusString = "1 row", .TransposeMode = FormGrid.ShowDataMode.No, .Data = data}
            Case "FormHtml"
                Return New FormHtml With {.Text = "Save Change SQL", .DetectTextFormat = False, .HtmlText = "UPDATE fm_items SET name = 'plum' WHERE id = 1"}
            Case Else
                ' FormConnect, set as DbConnectionWizard sets it for a new table.
                Dim connectedInfo As New DbConnectedObjectInfo(DbApplication.GetDbWorkbook(Book))
                Dim form As New FormConnect With {.DialogMode = ConnectDialogMode.InsertTable}
                With form.ConnectionData
                    .Factory = DbObjectFactory.GetObjectFactory
                    .Helper = New ConnectionWizardHelper With {.Workbook = Book}
                    .DataCultureInfo = DbApplication.GetDbWorkbook(Book).DataCultureInfo
                    .EnableAddIn = AddInGlobal.AddInEnabled(Book)
                    .InitialDirectory = Book.Path
                    .Connection.ExcelConnectionString = connectedInfo.Connection.ExcelConnectionString
                    .ObjectInfo.CopyFromObjectInfo(connectedInfo)
                End With
                Return form
        End Select
    End Function

    <Theory>
    <InlineData("FormOptions")>
    <InlineData("FormParameters")>
    <InlineData("FormParameterEditor")>
    <InlineData("FormSaveLoad")>
    <InlineData("FormTableFormats")>
    <InlineData("FormWorkbookInfo")>
    <InlineData("FormInsertAs")>
    <InlineData("FormAbout")>
    <InlineData("FormRate")>
    <InlineData("FormImage")>
    <InlineData("FormTableViews")>
    <InlineData("FormSaveViewAs")>
    <InlineData("FormDvAbout")>
    <InlineData("FormDvRate")>
    <InlineData("FormCalendar")>
    <InlineData("FormGrid")>
    <InlineData("FormHtml")>
    <InlineData("FormConnect")>
    Public Sub FormOpensShowsItsControlsAndCloses(name As String)
        ' An error in an event the message loop raises goes here, not to the test.
        Dim failure As Exception = Nothing
        ' The lambda keeps the exception instead of rethrowing, so the form is still closed and
        ' the handler removed before the test fails.
        Dim handler As Threading.ThreadExceptionEventHandler = Sub(sender, e) failure = e.Exception
        AddHandler WinForms.Application.ThreadException, handler
        Try
            Using form = NewForm(name)
                form.Show()
                ' DoEvents runs the queued messages, so the events raised by Show fire before the
                ' assertions.
                WinForms.Application.DoEvents()

                Assert.True(form.Visible)
                Assert.NotEmpty(form.Controls)
                form.Close()
                ' A second DoEvents runs the events raised by Close, so an error in them reaches
                ' the handler before it is removed.
                WinForms.Application.DoEvents()
                Assert.False(form.Visible)
            End Using
        Finally
            ' Removing the handler in Finally keeps a failing test from leaving it on
            ' Application.ThreadException for later tests.
            RemoveHandler WinForms.Application.ThreadException, handler
        End Try
        ' Checked after removal, with the exception text as the message when an event failed.
        Assert.True(failure Is Nothing, failure?.ToString())
    End Sub

    ''' <summary>Started as Excel in a language with no translation file: OK saves the interface language English.</summary>
    <Fact>
    Public Sub OptionsOkUnderALanguageWithoutTranslationSavesEnglish()
        ' The thread's UI culture is kept to be restored in Finally, since later tests run on this
        ' same thread.
        Dim culture = Threading.Thread.CurrentThread.CurrentUICulture
        Using New RegistryValues("DisplayLanguage")
            Try
                ' The constructor already started the add-in, so it is shut down, the culture
                ' switched to de-DE, and started again, making startup run under German.
                AddIn.OnShutdown()
                Threading.Thread.CurrentThread.CurrentUICulture = New Globalization.CultureInfo("de-DE")
                AddIn.OnStartup()
                Using form = NewForm("FormOptions")
                    form.Show()
                    ' PerformClick raises Click at once, so the OK handler has closed the form and
                    ' written the registry before the asserts, with no DoEvents.
                    CType(form, FormOptions).ButtonOK.PerformClick()

                    Assert.False(form.Visible)
                    Assert.Equal("en", AppReg.DbRegistry.DisplayLanguage)
                End Using
            Finally
                Threading.Thread.CurrentThread.CurrentUICulture = culture
            End Try
        End Using
    End Sub

    ''' <summary>With an interface language that only TableViews translates, OK closes and keeps the display language.</summary>
    <Fact>
    Public Sub OptionsOkUnderALanguageOnlyTableViewsTranslatesCloses()
        ' The file sits beside the assembly holding FormOptions, named with the TableViews- prefix
        ' and the fr culture that Load reads at the next step.
        Dim translation = Path.Combine(Path.GetDirectoryName(GetType(FormOptions).Assembly.Location), "TableViews-fr.txt")
        Using New RegistryValues("DisplayLanguage")
            Try
                ' One entry is enough for the translation file to exist.
                File.WriteAllText(translation, "Cancel=Annuler")
                LocalizationManager.Load("TableViews-", New Globalization.CultureInfo("fr"))
                Using form = NewForm("FormOptions")
                    form.Show()
                    CType(form, FormOptions).ButtonOK.PerformClick()

                    Assert.False(form.Visible)
                    ' Nothing means OK wrote no display language, unlike the German case that
                    ' saves en.
                    Assert.Null(AppReg.DbRegistry.DisplayLanguage)
                End Using
            Finally
                File.Delete(translation)
                ' The translation file is removed and the SaveToDB strings reloaded in English, so
                ' later tests on this thread do not see French.
                LocalizationManager.Load("SaveToDB-", New Globalization.CultureInfo("en"))
            End Try
        End Using
    End Sub

End Class
