Imports System.Data
Imports System.Data.Odbc
Imports System.IO
Imports System.Windows.Forms
Imports Microsoft.Office.Interop.Excel
Imports SaveToDB

''' <summary>
''' Task panes as a user meets them, with the add-in started as ThisAddIn starts it: the cell
''' editor, the list editor, a handler's result in its table's pane, and the pane's size and grid
''' columns kept in the workbook.
''' </summary>
<Collection("Database")>
Public Class TaskPaneTests
    Implements IDisposable

    Private Shared ReadOnly Host As String = If(Environment.GetEnvironmentVariable("SAVETODB_TEST_HOST"), "127.0.0.1")
    Private Shared ReadOnly ConnectionText As String = "ODBC;DRIVER={PostgreSQL Unicode};SERVER=" & Host & ";PORT=5432;DATABASE=savetodb;UID=savetodb;PWD=savetodb;"

    Private ReadOnly App As New Microsoft.Office.Interop.Excel.Application()
    Private ReadOnly AddIn As New ThisAddIn(App)

    Public Sub New()
        AddIn.OnStartup()
        TableViews.DvOptions.ShowCellEditor = True
        TableViews.DvOptions.ShowListEditor = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each wb As Workbook In App.Workbooks.Cast(Of Workbook).ToArray()
            wb.Close(False)
        Next
        AddIn.OnShutdown()
    End Sub

    Private Function NewSheet() As Worksheet
        Return CType(App.Workbooks.Add().Worksheets(1), Worksheet)
    End Function

    Private Function EditorPart(Of T As Control)(ws As Worksheet, pane As DbWorkbook.CommonTaskPane) As T
        Dim dbwb = DbApplication.GetDbWorkbook(CType(ws.Parent, Workbook))
        Assert.True(dbwb.TaskPaneVisible(pane))
        Return dbwb.CommonTaskPanes(pane).Control.Controls.OfType(Of T)().Single()
    End Function

    <Fact>
    Public Sub CellEditorShowsLongTextAndSavesIt()
        Dim ws = NewSheet()
        App.TypeValue(ws.Range("B2"), "first" & vbLf & "second")
        ws.Range("B2").Select()

        Dim editor = EditorPart(Of TaskPartCellEditor)(ws, DbWorkbook.CommonTaskPane.CellEditor)
        Assert.Equal("first" & vbCrLf & "second", editor.EditBox.Text)

        ' Save types into the active cell with SendKeys, through Excel's window: on the multi-line
        ' cell, and on a numeric one, which the docked editor shows too.
        editor.EditBox.Text = "one" & vbCrLf & "two"
        editor.SaveToolStripButton.PerformClick()
        Assert.Equal("one" & vbLf & "two", ws.Range("B2").Value)
        App.TypeValue(ws.Range("C2"), "5")
        ws.Range("C2").Select()
        Assert.Equal("5", editor.EditBox.Text)
        editor.EditBox.Text = "7"
        editor.SaveToolStripButton.PerformClick()
        Assert.Equal(7.0, ws.Range("C2").Value)

        ws.Range("B2:C3").Select()
        Assert.False(DbApplication.GetDbWorkbook(CType(ws.Parent, Workbook)).CellEditorVisible)
    End Sub

    <Fact>
    Public Sub CellEditorShowsInAWindowOfItsOwnWhileVisible()
        Dim ws = NewSheet()
        App.TypeValue(ws.Range("B2"), "first" & vbLf & "second")
        ws.Range("B2").Select()

        Dim window = EditorPart(Of TaskPartCellEditor)(ws, DbWorkbook.CommonTaskPane.CellEditor).FindForm()
        Assert.True(window IsNot Nothing AndAlso window.Visible)
        Assert.Equal("Cell Editor", window.Text)

        ws.Range("B2:C3").Select()
        Assert.False(window.Visible)
    End Sub

    <Fact>
    Public Sub ListEditorShowsValidationListAndWritesTheChosenValue()
        Dim ws = NewSheet()
        ws.Range("C3").Validation.Add(XlDVType.xlValidateList, Formula1:="red,green,blue")
        ws.Range("C3").Value = "red"
        ' The add-in reads a sheet's validated cells when the sheet is activated.
        CType(ws.Parent, Workbook).Worksheets.Add()
        ws.Activate()
        ws.Range("C3").Select()

        Dim editor = EditorPart(Of TaskPartListEditor)(ws, DbWorkbook.CommonTaskPane.ListEditor)
        Assert.Equal({"red", "green", "blue"}, editor.Items.Select(Function(item) CStr(item)))
        editor.ListBox1.SelectedItem = "green"
        editor.SaveToolStripButton.PerformClick()
        Assert.Equal("green", ws.Range("C3").Value)
    End Sub

    ''' <summary>
    ''' Inserts tp_items with a SelectionChange handler whose target is the task pane, selects the
    ''' first row and waits for the handler's table in the table's pane.
    ''' </summary>
    Private Function ShowItemDetails(ws As Worksheet) As TaskPartTable
        Dim utilities As New AddInUtilities()
        Assert.True(utilities.InsertConnectedListObject(ws.Range("B2"), ConnectionText, "tp_items", "TABLE"), utilities.LastResultMessage)
        ws.Range("B3").Select()
        Return WaitForTablePart(ws.ListObjects(1).Name)
    End Function

    Private Function WaitForTablePart(listObjectName As String) As TaskPartTable
        Dim until = DateTime.Now.AddSeconds(20)
        Do
            System.Windows.Forms.Application.DoEvents()
            Dim pane = AddIn.CustomTaskPanes.Cast(Of Microsoft.Office.Tools.CustomTaskPane)().FirstOrDefault(Function(p) p.Title = listObjectName)
            Dim part = pane?.Control.Controls.OfType(Of TaskPartTable)().FirstOrDefault()
            If part IsNot Nothing AndAlso part.Data IsNot Nothing AndAlso pane.Visible Then Return part
            Threading.Thread.Sleep(20)
        Loop While DateTime.Now < until
        Throw New TimeoutException("No task pane table for " & listObjectName)
    End Function

    Private Shared Sub CreateItems()
        Dim script = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Sql", "postgresql.sql"))
        Using db As New OdbcConnection(ConnectionText.Substring(5))
            db.Open()
            For Each statement In script.Split(";"c).Concat({
                    "DROP TABLE IF EXISTS tp_items",
                    "CREATE TABLE tp_items (id int PRIMARY KEY, name varchar(20), price decimal(10,2))",
                    "INSERT INTO tp_items VALUES (1, 'Apple', 1.5), (2, 'Pear', 2)",
                    "DELETE FROM xls.handlers WHERE TABLE_NAME = 'tp_items'",
                    "INSERT INTO xls.handlers (TABLE_SCHEMA, TABLE_NAME, COLUMN_NAME, EVENT_NAME, HANDLER_NAME, HANDLER_TYPE, HANDLER_CODE, TARGET_WORKSHEET)" &
                        " VALUES ('public', 'tp_items', NULL, 'SelectionChange', 'tp_details', 'CODE', 'SELECT id, name, price FROM tp_items WHERE id >= @id', '_TaskPane')"})
                If String.IsNullOrWhiteSpace(statement) Then Continue For
                Using command As New OdbcCommand(statement, db)
                    command.ExecuteNonQuery()
                End Using
            Next
        End Using
        DbLoader.ClearCache()
    End Sub

    <Fact>
    Public Sub HandlerWithTaskPaneTargetShowsItsTable()
        CreateItems()
        Dim part = ShowItemDetails(NewSheet())
        Assert.Equal({"Apple", "Pear"}, part.Data.Rows.Cast(Of DataRow).Select(Function(row) CStr(row("name"))))
    End Sub

    ''' <summary>Typed commands, the last one typed once the condition holds (at most 20 s later), as a user
    ''' waits to see a result; Met tells whether it held.</summary>
    Private NotInheritable Class WaitingInput
        Inherits TextReader
        Private ReadOnly Lines As Queue(Of String)
        Private ReadOnly Condition As Func(Of Boolean)
        Friend Met As Boolean

        Friend Sub New(lines As IEnumerable(Of String), condition As Func(Of Boolean))
            Me.Lines = New Queue(Of String)(lines)
            Me.Condition = condition
        End Sub

        Public Overrides Function ReadLine() As String
            If Lines.Count = 1 Then Met = Threading.SpinWait.SpinUntil(Condition, 20000)
            Return If(Lines.Count = 0, Nothing, Lines.Dequeue())
        End Function
    End Class

    ''' <summary>
    ''' In ExcelHost, with no form open, the handler's table loaded in the background shows in its
    ''' pane while the user waits between commands.
    ''' </summary>
    <Fact>
    Public Sub HandlerResultShowsInTheHostBetweenCommands()
        CreateItems()
        ' Read on the host's input thread while the host works: a change under way reads as not yet.
        Dim shown = Function()
                        Try
                            Return TaskPaneManager.CustomTaskPanes.Cast(Of Microsoft.Office.Tools.CustomTaskPane)().Any(Function(p) p.Visible AndAlso p.Control.Controls.OfType(Of TaskPartTable)().Any(Function(part) part.Data IsNot Nothing))
                        Catch ex As Exception
                            Return False
                        End Try
                    End Function
        Dim input As New WaitingInput({"macro InsertConnectedListObject B2, """ & ConnectionText & """, ""tp_items"", ""TABLE""", "select B3", "quit"}, shown)
        Dim output As New StringWriter()

        Assert.Equal(0, ExcelHost.Host.Run(input, output))
        Assert.True(input.Met, output.ToString())
    End Sub

    ''' <summary>Runs ExcelHost on a workbook whose C3 offers red, green and blue (red chosen), selects C3 and
    ''' quits once the condition holds on the list editor shown (Nothing until it shows).</summary>
    Private Shared Function RunListEditor(condition As Func(Of TaskPartListEditor, Worksheet, Boolean)) As Boolean
        Dim excel As New Microsoft.Office.Interop.Excel.Application()
        Dim ws = CType(excel.Workbooks.Add().Worksheets(1), Worksheet)
        ws.Range("C3").Validation.Add(XlDVType.xlValidateList, Formula1:="red,green,blue")
        ws.Range("C3").Value = "red"
        Dim shown = Function()
                        Try
                            Return condition(TaskPaneManager.CustomTaskPanes.Cast(Of Microsoft.Office.Tools.CustomTaskPane)().Where(Function(p) p.Visible).SelectMany(Function(p) p.Control.Controls.OfType(Of TaskPartListEditor)()).FirstOrDefault(), ws)
                        Catch ex As Exception
                            Return False
                        End Try
                    End Function
        Dim input As New WaitingInput({"sheet add", "sheet activate Sheet1", "select C3", "quit"}, shown)
        Assert.Equal(0, ExcelHost.Host.Run(input, New StringWriter(), excel))
        Return input.Met
    End Function

    ''' <summary>Down and Enter typed into the list editor in ExcelHost reach its ProcessCmdKey through the host's
    ''' message loop: Enter writes the item chosen.</summary>
    <Fact>
    Public Sub ListEditorEnterInTheHostWritesTheChosenItem()
        Dim typed As Boolean
        Assert.True(RunListEditor(Function(editor, ws)
                                      If editor IsNot Nothing AndAlso Not typed Then
                                          typed = True
                                          editor.BeginInvoke(Sub()
                                                                 editor.ListBox1.Focus()
                                                                 SendKeys.Send("{DOWN}{ENTER}")
                                                             End Sub)
                                      End If
                                      Return "green".Equals(ws.Range("C3").Value)
                                  End Function))
    End Sub

    ''' <summary>At quit ExcelHost disposes the panes it showed, with their controls, as the VSTO runtime does, so
    ''' no finalizer of theirs crashes Mono at exit.</summary>
    <Fact>
    Public Sub HostQuitAfterAPaneShowedDisposesIt()
        Dim shown As TaskPartListEditor = Nothing
        Assert.True(RunListEditor(Function(editor, ws)
                                      shown = editor
                                      Return editor IsNot Nothing
                                  End Function))
        Assert.True(shown.IsDisposed)
    End Sub

    <Fact>
    Public Sub PaneSizeAndColumnsSurviveSaveAndReopen()
        CreateItems()
        Dim ws = NewSheet()
        ' The add-in keeps its data in a workbook that has its sheets.
        Assert.True(New AddInUtilities().InsertAddInSheets(CType(ws.Parent, Workbook)))
        Dim part = ShowItemDetails(ws)
        Dim listObjectName = ws.ListObjects(1).Name
        Dim pane = AddIn.CustomTaskPanes.Cast(Of Microsoft.Office.Tools.CustomTaskPane)().Single(Function(p) p.Title = listObjectName)
        pane.Width = 333
        part.Table.Columns("price").DefaultCellStyle.Format = "#,##0.00"

        Dim fileName = Path.Combine(Path.GetTempPath(), "taskpanes-" & Guid.NewGuid().ToString("N") & ".xlsx")
        Try
            Dim wb = CType(ws.Parent, Workbook)
            wb.SaveAs(fileName)
            wb.Close()
            ws = CType(App.Workbooks.Open(fileName).Worksheets(1), Worksheet)
            ws.Range("B3").Select()

            part = WaitForTablePart(listObjectName)
            Assert.Equal(333, CType(part.Parent, TaskPaneControl).CustomTaskPane.Width)
            Assert.Equal("#,##0.00", part.Table.Columns("price").DefaultCellStyle.Format)
        Finally
            File.Delete(fileName)
        End Try
    End Sub

    ''' <summary>A stored size that is not a whole number is applied, shown as chosen, and can be chosen again.</summary>
    <Fact>
    Public Sub CellEditorTakesAFractionalFontSize()
        Using New RegistryValues("CellEditorFontSize", "CellEditorFontName")
            AppReg.DbRegistry.CellEditorFontSize = 8.5F
            Dim ws = NewSheet()
            App.TypeValue(ws.Range("B2"), "first" & vbLf & "second")
            ws.Range("B2").Select()

            Dim editor = EditorPart(Of TaskPartCellEditor)(ws, DbWorkbook.CommonTaskPane.CellEditor)
            Assert.Equal(8.5F, editor.EditBox.Font.Size)
            Assert.Equal("8.5", CStr(editor.ToolStripComboBoxFontSize.SelectedItem))
            editor.ToolStripComboBoxFontSize.SelectedItem = "12"
            Assert.Equal(12.0F, editor.EditBox.Font.Size)
            editor.ToolStripComboBoxFontSize.SelectedItem = "8.5"
            Assert.Equal(8.5F, AppReg.DbRegistry.CellEditorFontSize)
        End Using
    End Sub

    ''' <summary>Typing in the filter box of a cleared list editor shows an empty list.</summary>
    <Fact>
    Public Sub ListEditorFilterTypedAfterClearShowsNoList()
        Using editor As New TaskPartListEditor()
            editor.SetItem("red", "red,green", New System.ComponentModel.BindingList(Of Object)(New List(Of Object) From {"red", "green"}))
            editor.Clear()
            editor.ToolStripTextBoxFilter.Text = "g"
            Assert.Equal(0, editor.ListBox1.Items.Count)
        End Using
    End Sub

    ''' <summary>The docked cell editor stays open, empty, when several cells change at once.</summary>
    <Fact>
    Public Sub DockedCellEditorFollowsAChangeOfSeveralCells()
        Dim ws = NewSheet()
        ws.ListObjects.Add(XlListObjectSourceType.xlSrcRange, ws.Range("E2:F3"), , XlYesNoGuess.xlYes)
        App.TypeValue(ws.Range("B2"), "first" & vbLf & "second")
        ws.Range("B2").Select()
        Dim editor = EditorPart(Of TaskPartCellEditor)(ws, DbWorkbook.CommonTaskPane.CellEditor)
        Assert.False(DbApplication.GetDbWorkbook(CType(ws.Parent, Workbook)).CellEditorFloated)

        ws.Range("B2:C3").ClearContents()

        Assert.Equal("", editor.EditBox.Text)
    End Sub

End Class
