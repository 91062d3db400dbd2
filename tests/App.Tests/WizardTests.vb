Imports System.Data.Odbc
Imports WinForms = System.Windows.Forms
Imports Galtario.ConnectionWizard
Imports Microsoft.Office.Interop.Excel
Imports SaveToDB
Imports SaveToDB.Forms

''' <summary>
''' The connection wizard as the ribbon runs it (DbConnectionWizard), its dialog driven through its
''' own controls while it is open: insert a table, publish a table, change the connection.
''' </summary>
<Collection("Database")>
Public Class WizardTests

    ''' <summary>
    ''' The server comes from SAVETODB_TEST_HOST, or the loopback address when that variable is
    ''' unset.
    ''' </summary>
    Private Shared ReadOnly Host As String = If(Environment.GetEnvironmentVariable("SAVETODB_TEST_HOST"), "127.0.0.1")

    ''' <summary>Runs the statements; returns the last one's first value.</summary>
    Friend Shared Function Execute(driver As String, sql As String, Optional database As String = "savetodb") As Object
        ' The ODBC driver name goes in braces, and the database defaults to savetodb. A new
        ' connection is opened on each call.
        Using db As New OdbcConnection("DRIVER={" & driver & "};SERVER=" & Host & ";DATABASE=" & database & ";UID=savetodb;PWD=savetodb")
            db.Open()
            Dim result As Object = Nothing
            ' Statements are split on ';' and blank pieces are skipped, so a trailing ';' is
            ' harmless. Each statement runs through ExecuteScalar and overwrites the result, so
            ' only the last statement's first value is returned. For example, a COUNT(*) placed
            ' last returns its count.
            For Each statement In sql.Split(";"c).Where(Function(s) Not String.IsNullOrWhiteSpace(s))
                Using command As New OdbcCommand(statement, db)
                    result = command.ExecuteScalar()
                End Using
            Next
            Return result
        End Using
    End Function

    ''' <summary>
    ''' A sheet with an Excel table at B3 whose first cell is active.
    ''' </summary>
    Private Shared Function NewSheet(ParamArray rows As Object()()) As Worksheet
        ' Row r, column c goes to cell (3+r, 2+c). The first row becomes the headers, and
        ' CurrentRegion from B3 spans the whole block. For example, {"x"}, {1} gives a table at
        ' B3:B4 with header x and one row.
        Dim app As New Microsoft.Office.Interop.Excel.Application()
        Dim ws = CType(app.Workbooks.Add().Worksheets(1), Worksheet)
        For r = 0 To rows.Length - 1
            For c = 0 To rows(r).Length - 1
                CType(ws.Cells(3 + r, 2 + c), Range).Value = rows(r)(c)
            Next
        Next
        ws.ListObjects.Add(XlListObjectSourceType.xlSrcRange, ws.Range("B3").CurrentRegion, , XlYesNoGuess.xlYes)
        ws.Range("B3").Select()
        Return ws
    End Function

    ''' <summary>
    ''' This returns the header's column as text joined with "|", top row first.
    ''' </summary>
    Private Shared Function Values(lo As ListObject, header As String) As String
        Dim column = lo.ListColumns(header).Index
        Return String.Join("|", Enumerable.Range(1, lo.ListRows.Count).Select(Function(r) CStr(CType(lo.DataBodyRange.Cells(r, column), Range).Value)))
    End Function

    ''' <summary>
    ''' Runs the wizard; the steps drive its dialog once it shows.
    ''' </summary>
    Private Shared Function RunWizard(ws As Worksheet, mode As ConnectDialogMode, steps As Action(Of FormConnect)) As Boolean
        ' The lambda sets result once RunConnectionWizard returns, which happens only after the
        ' dialog closes.
        Dim result = False
        DriveWizard(steps, Sub() result = DbConnectionWizard.RunConnectionWizard(ws.Application, mode))
        Return result
    End Function

    ''' <summary>
    ''' Does the work that opens the wizard; the steps drive its dialog once it shows, the parameter
    ''' dialog is accepted and message boxes are closed (forms of this thread only). A step that
    ''' leaves the dialog open fails the test with the dialog's message.
    ''' </summary>
    Friend Shared Sub DriveWizard(steps As Action(Of FormConnect), work As Action)
        ' The Idle handler and the body below share failure and driven.
        Dim failure As String = Nothing
        Dim driven = False
        Dim handler As EventHandler =
            Sub()
                ' The open forms are copied to a list first, because closing a form changes
                ' OpenForms while it is being enumerated.
                For Each form In WinForms.Application.OpenForms.Cast(Of WinForms.Form)().ToList()
                    Dim wizard = TryCast(form, FormConnect)
                    ' Hidden forms and forms owned by another thread are skipped, so every form
                    ' touched here belongs to this thread.
                    If Not form.Visible OrElse form.InvokeRequired Then
                        Continue For
                    ElseIf TypeOf form Is FormParameters Then
                        DirectCast(form, FormParameters).ButtonOK.PerformClick()
                    ElseIf wizard Is Nothing Then
                        ' Any other visible form of this thread is closed so that work can
                        ' continue.
                        form.Close()
                    ElseIf Not driven Then
                        driven = True
                        Try
                            steps(wizard)
                            ' Steps that end without DialogResult OK record the wizard's own
                            ' message, which explains why it stayed open.
                            If wizard.DialogResult <> WinForms.DialogResult.OK Then failure = "The wizard stays open: " & wizard.LabelMessage.Text
                        Catch ex As Exception
                            failure = ex.ToString()
                        End Try
                        ' Closing the wizard on failure lets the modal call return, so the
                        ' assertion below can report the failure instead of the test waiting on
                        ' the dialog.
                        If failure IsNot Nothing Then wizard.Close()
                    End If
                Next
            End Sub
        ' Idle is raised by the message loop, including the wizard's modal loop, so the handler
        ' runs while work is blocked inside the dialog.
        AddHandler WinForms.Application.Idle, handler
        Try
            work()
            Assert.True(failure Is Nothing, failure)
        Finally
            ' The handler is removed in finally so that it cannot drive forms in later tests.
            RemoveHandler WinForms.Application.Idle, handler
        End Try
    End Sub

    ''' <summary>
    ''' The provider, server and database steps, each followed by Next.
    ''' </summary>
    Friend Shared Sub Connect(wizard As FormConnect, provider As String, database As String)
        ' FindString picks the first provider whose text starts with the given words. For example,
        ' "MySQL" is used for the MariaDB server.
        wizard.ComboBoxProvider.SelectedIndex = wizard.ComboBoxProvider.FindString(provider)
        wizard.ButtonNext.PerformClick()
        ' The second page takes the server and a SQL login, with integrated security turned off.
        wizard.ComboBoxServer.Text = Host
        wizard.CheckBoxIntegratedSecurity.Checked = False
        wizard.TextBoxUserName.Text = "savetodb"
        wizard.TextBoxPassword.Text = "savetodb"
        wizard.ButtonNext.PerformClick()
        ' The third page takes the database name.
        wizard.ComboBoxDatabase.Text = database
        wizard.ButtonNext.PerformClick()
    End Sub

    Private Shared Sub InsertTable(ws As Worksheet, provider As String, queryObject As String)
        Assert.True(RunWizard(ws, ConnectDialogMode.ConnectTables,
            Sub(wizard)
                Connect(wizard, provider, "savetodb")
                ' The wizard lists objects as "schema.name (TABLE)".
                wizard.ListBoxObjects.SelectedIndex = wizard.ListBoxObjects.FindString(queryObject & " (TABLE)")
                wizard.ButtonFinish.PerformClick()
            End Sub))
    End Sub

    <Fact>
    Public Sub InsertsPostgreSqlTable()
        ' The table is dropped and recreated on each run, so its rows are always Apple and Pear.
        Execute("PostgreSQL Unicode", "DROP TABLE IF EXISTS wz_items; CREATE TABLE wz_items (id int PRIMARY KEY, name varchar(20)); INSERT INTO wz_items VALUES (1, 'Apple'), (2, 'Pear')")
        Dim ws = NewSheet({"x"}, {1})
        InsertTable(ws, "PostgreSQL", "public.wz_items")
        Assert.Equal("Apple|Pear", Values(ws.ListObjects(1), "name"))
    End Sub

    <Fact>
    Public Sub PublishesExcelTableToNewMariaDbTable()
        Execute("MariaDB Unicode", "DROP TABLE IF EXISTS wz_published")
        ' The three columns hold text, numbers and dates, so the published table needs a type for
        ' each.
        Dim ws = NewSheet({"Name", "Price", "Sold"}, {"Apple", 1.5, #2024-03-01#}, {"Pear", 2.0, #2024-03-02#})
        Assert.True(RunWizard(ws, ConnectDialogMode.PublishQuery,
            Sub(wizard)
                Connect(wizard, "MySQL", "savetodb")
                wizard.TextBoxTableName.Text = "wz_published"
                wizard.ButtonFinish.PerformClick()
            End Sub))
        ' A count of 2 shows that both rows arrived, with Price compared as a number and Sold
        ' compared as a date.
        Assert.Equal(2L, CLng(Execute("MariaDB Unicode", "SELECT COUNT(*) FROM wz_published WHERE Price > 1 AND Sold < '2024-04-01'")))
        ' After publishing, the active sheet holds a table read back from the new database table.
        ' It carries an ID column numbered 1 and 2 beside the published columns.
        Dim copy = CType(ws.Application.ActiveSheet, Worksheet).ListObjects(1)
        Assert.Equal("Apple|Pear", Values(copy, "Name"))
        Assert.Equal("1|2", Values(copy, "ID"))
    End Sub

    <Fact>
    Public Sub ChangesConnectionOfTables()
        ' {0} is the one name stored in the table, so a reload shows which database it came from.
        Const Table = "DROP TABLE IF EXISTS wz_items; CREATE TABLE wz_items (id int PRIMARY KEY, name varchar(20)); INSERT INTO wz_items VALUES (1, '{0}')"
        ' The second database is created only if pg_database does not already list it.
        If CLng(Execute("PostgreSQL Unicode", "SELECT COUNT(*) FROM pg_database WHERE datname = 'savetodb_wizard'")) = 0 Then
            Execute("PostgreSQL Unicode", "CREATE DATABASE savetodb_wizard")
        End If
        ' The same table holds Apple in savetodb and Quince in savetodb_wizard.
        Execute("PostgreSQL Unicode", String.Format(Table, "Apple"))
        Execute("PostgreSQL Unicode", String.Format(Table, "Quince"), "savetodb_wizard")
        Dim ws = NewSheet({"x"}, {1})
        InsertTable(ws, "PostgreSQL", "public.wz_items")
        ' The two Next clicks keep the provider and server pages as they are, so only the database
        ' changes.
        Assert.True(RunWizard(ws, ConnectDialogMode.SetupServers,
            Sub(wizard)
                wizard.ButtonNext.PerformClick()
                wizard.ButtonNext.PerformClick()
                wizard.ComboBoxDatabase.Text = "savetodb_wizard"
                wizard.ButtonNext.PerformClick()
                wizard.ButtonFinish.PerformClick()
            End Sub))
        ' The table's connection now names the new database, and reloading the query reads Quince
        ' from it.
        Dim sd = DbListObjects.GetDbListObject(ws.ListObjects(1))
        Assert.Equal("savetodb_wizard", sd.Connection.Database)
        Assert.True(DbDataTable.ReloadQuery(sd, True, False))
        Assert.Equal("Quince", Values(ws.ListObjects(1), "name"))
    End Sub

    ''' <summary>The cell to insert at is picked on another sheet: the table goes there, and the sheet the wizard started on keeps its cell.</summary>
    <Fact>
    Public Sub InsertsTableAtACellPickedOnAnotherSheet()
        Execute("PostgreSQL Unicode", "DROP TABLE IF EXISTS wz_items; CREATE TABLE wz_items (id int PRIMARY KEY, name varchar(20)); INSERT INTO wz_items VALUES (1, 'Apple'), (2, 'Pear')")
        ' The wizard starts on the first sheet with D5 active, while a second sheet exists after
        ' it.
        Dim app As New Microsoft.Office.Interop.Excel.Application()
        Dim wb = app.Workbooks.Add()
        Dim ws = CType(wb.Worksheets(1), Worksheet)
        Dim other = CType(wb.Worksheets.Add(After:=ws), Worksheet)
        ws.Activate()
        ws.Range("B2").Value = "keep"
        ws.Range("D5").Select()
        ' The reply the input box gets names B2 on the other sheet, in the form SheetName!B2.
        app.InputBoxAnswer = other.Name & "!B2"
        Assert.True(RunWizard(ws, ConnectDialogMode.ConnectTables,
            Sub(wizard)
                Connect(wizard, "PostgreSQL", "savetodb")
                wizard.ListBoxObjects.SelectedIndex = wizard.ListBoxObjects.FindString("public.wz_items (TABLE)")
                wizard.ButtonFinish.PerformClick()
            End Sub))
        ' The starting sheet keeps its value in B2 and gains no table.
        Assert.Equal("keep", ws.Range("B2").Value)
        Assert.Equal(0, ws.ListObjects.Count)
        Assert.Equal("Apple|Pear", Values(other.ListObjects(1), "name"))
    End Sub

    ''' <summary>Very small numbers, written by "G" in exponent form, are published as decimals, not integers.</summary>
    <Fact>
    Public Sub PublishCountsDecimalsOfSmallNumbers()
        ' Both rates have five decimal places. For example, 0.00001 is written by "G" as 1E-05,
        ' which shows no decimal point.
        Dim ws = NewSheet({"Name", "Rate"}, {"Apple", 0.00001}, {"Pear", 0.00002})
        Dim columns As New List(Of DbPublishColumnInfo)
        ' PublishTable.Load fills one column description for each Excel column. Rate is expected
        ' to be typed DecimalNumber with a scale of 5.
        PublishTable.Load(ws.ListObjects(1), columns)
        Dim rate = columns.Single(Function(c) c.ExcelColumnName = "Rate")
        Assert.Equal(Galtario.Data.DbExcelType.DecimalNumber, rate.ExcelDataType)
        Assert.Equal(5, rate.ExcelMaxScale)
    End Sub

End Class
