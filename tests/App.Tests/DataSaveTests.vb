Imports System.Data.Odbc
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports Galtario.ExcelEvents
Imports Microsoft.Office.Interop.Excel
Imports SaveToDB
Imports WinForms = System.Windows.Forms

''' <summary>
''' Saving and export against PostgreSQL and MariaDB: a table (ds_items) is inserted into a sheet
''' through DbDataTable, edited there as a user does, and saved through DbDataTable, DbListObject
''' and DbChangeCache, or exported through DbSaveAs.
''' </summary>
<Collection("Database")>
Public Class DataSaveTests

    ''' <summary>
    ''' The host is read from the same environment variable as in the loading tests, with the
    ''' loopback address when it is unset.
    ''' </summary>
    Private Shared ReadOnly Host As String = If(Environment.GetEnvironmentVariable("SAVETODB_TEST_HOST"), "127.0.0.1")

    ''' <summary>
    ''' Runs once before any test of this class, so the storage loaders for fields and parameters
    ''' point at DbSaver before the first info is built.
    ''' </summary>
    Shared Sub New()
        ' As DbApp.Startup wires them.
        DbConnectedObjectInfo.StorageLoadFields = AddressOf DbSaver.LoadFields
        DbConnectedObjectInfo.StorageLoadParameters = AddressOf DbSaver.LoadParameters
    End Sub

    ''' <summary>
    ''' Any name other than "PostgreSQL" selects the MariaDB driver and port. Run drops the leading
    ''' "ODBC;" before opening the connection.
    ''' </summary>
    Private Shared Function ConnectionText(server As String) As String
        Return If(server = "PostgreSQL",
            "ODBC;DRIVER={PostgreSQL Unicode};SERVER=" & Host & ";PORT=5432;DATABASE=savetodb;UID=savetodb;PWD=savetodb;",
            "ODBC;DRIVER={MariaDB Unicode};SERVER=" & Host & ";PORT=3306;DATABASE=savetodb;UID=savetodb;PWD=savetodb;")
    End Function

    ''' <summary>
    ''' Runs the configuration script and the statements, then returns the rows of ds_items as
    ''' "id,name,qty;…".
    ''' </summary>
    Private Shared Function Run(server As String, ParamArray statements() As String) As String
        ' The configuration script is rerun on every call, including the calls made only to read
        ' ds_items back in the asserts.
        Dim script = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Sql", If(server = "PostgreSQL", "postgresql.sql", "mysql.sql")))
        Using db As New OdbcConnection(ConnectionText(server).Substring(5))
            db.Open()
            ' The script is split at semicolons, the caller's statements are appended whole, and
            ' blank pieces are skipped.
            For Each statement In script.Split(";"c).Concat(statements)
                If String.IsNullOrWhiteSpace(statement) Then Continue For
                Using command As New OdbcCommand(statement, db)
                    command.ExecuteNonQuery()
                End Using
            Next
            ' The cache is cleared only after every statement has changed the database, then the
            ' rows are read back.
            DbLoader.ClearCache()
            Dim rows As New List(Of String)
            ' Rows come in id order, each as id,name,qty joined by commas, with rows joined by
            ' semicolons, for example "1,a,1;2,b,2;3,c,3". ds_items must exist, so InsertTable's
            ' first Run creates it.
            Using command As New OdbcCommand("SELECT id, name, qty FROM ds_items ORDER BY id", db), reader = command.ExecuteReader()
                While reader.Read()
                    rows.Add(reader.GetValue(0) & "," & reader.GetValue(1) & "," & reader.GetValue(2))
                End While
            End Using
            Return String.Join(";", rows)
        End Using
    End Function

    ''' <summary>
    ''' Creates ds_items with the rows 1,a,1;2,b,2;3,c,3 and its save procedures, sets the given
    ''' INSERT_PROCEDURE, UPDATE_PROCEDURE and DELETE_PROCEDURE, and inserts the table into a new
    ''' workbook that has the add-in enabled.
    ''' </summary>
    Private Shared Function InsertTable(server As String, ParamArray procedures() As String) As DbListObject
        Dim pg = server = "PostgreSQL"
        Dim schema = If(pg, "public", "savetodb")
        ' The table is recreated so every test starts from ids 1 to 3 holding a, b and c. The
        ' PostgreSQL procedures read their arguments as $1 to $3. The MariaDB ones name their
        ' parameters like the columns, so the update qualifies the columns with ds_items. Earlier
        ' xls.objects and xls.formats rows for ds_items are deleted so no earlier test's settings
        ' are picked up.
        Run(server, "DROP TABLE IF EXISTS ds_items",
            "CREATE TABLE ds_items (id " & If(pg, "serial", "int AUTO_INCREMENT") & " PRIMARY KEY, name varchar(20) NOT NULL, qty int)",
            "INSERT INTO ds_items (name, qty) VALUES ('a', 1), ('b', 2), ('c', 3)",
            "DROP PROCEDURE IF EXISTS ds_items_insert", "DROP PROCEDURE IF EXISTS ds_items_update",
            If(pg, "CREATE PROCEDURE ds_items_insert(name varchar, qty int) LANGUAGE sql AS $$ INSERT INTO ds_items (name, qty) VALUES ($1, $2) $$",
                   "CREATE PROCEDURE ds_items_insert(name varchar(20), qty int) INSERT INTO ds_items (name, qty) VALUES (name, qty)"),
            If(pg, "CREATE PROCEDURE ds_items_update(id int, name varchar, qty int) LANGUAGE sql AS $$ UPDATE ds_items SET name = $2, qty = $3 WHERE ds_items.id = $1 $$",
                   "CREATE PROCEDURE ds_items_update(id int, name varchar(20), qty int) UPDATE ds_items SET ds_items.name = name, ds_items.qty = qty WHERE ds_items.id = id"),
            "DELETE FROM xls.objects WHERE TABLE_NAME = 'ds_items'", "DELETE FROM xls.formats WHERE TABLE_NAME = 'ds_items'")
        If procedures.Length > 0 Then
            ' Only when procedures are given is an xls.objects row added, filled in the order
            ' insert, update, delete, with each value's quotes doubled for its SQL literal. A
            ' value may be a procedure name or SQL code, as the delete "DELETE FROM ds_items WHERE
            ' id = @id" is.
            Run(server, "INSERT INTO xls.objects (TABLE_SCHEMA, TABLE_NAME, TABLE_TYPE, INSERT_PROCEDURE, UPDATE_PROCEDURE, DELETE_PROCEDURE) VALUES (" &
                "'" & schema & "', 'ds_items', 'TABLE', " & String.Join(", ", procedures.Select(Function(p) "'" & p.Replace("'", "''") & "'")) & ")")
        End If

        ' Each call starts its own Excel application with its events, adds a saved workbook, runs
        ' the startup load and inserts the add-in's sheets, all before the object is loaded.
        Dim app As New Application()
        ExcelEvents.Startup(app)
        Dim wb = DataTestWorkbook.AddSaved(app)
        ExcelEvents.LoadWorkbooksAtStartup(app)
        DbSheets.Insert(wb)
        Dim info As New DbConnectedObjectInfo(DbApplication.GetDbWorkbook(wb))
        info.Connection.ExcelConnectionString = ConnectionText(server)
        ' The object name is schema-qualified, and the HTML export shows it as its title.
        info.QueryObject = schema & ".ds_items"
        Assert.True(DbLoader.LoadObjectInformation(info), DbLoader.LastMessage)
        Dim message As String = Nothing
        Dim sd = DbDataTable.InsertListObject(CType(wb.Worksheets(1), Worksheet), "B2", info, False, Nothing, message)
        ' The table must be editable, because every save test changes it in the sheet.
        Assert.True(sd IsNot Nothing AndAlso sd.IsEditable, message)
        Return sd
    End Function

    ''' <summary>
    ''' Renames b to it's, deletes c and adds d, as a user does in the sheet.
    ''' </summary>
    Private Shared Sub EditTable(sd As DbListObject)
        Dim lo = sd.ListObject
        ' The data body's columns are row number, id, name and qty, so cell (2, 3) is the name of
        ' the second row, b.
        Dim cell = lo.DataBodyRange.Cells(2, 3)
        cell.Value = "it's"
        ' Each edit made by code is reported to DbChangeCache together with the changed range.
        DbChangeCache.Update(lo, cell)
        lo.ListRows(3).Delete()
        ' The new row leaves id empty, so the identity supplies 4, the next value after 1 to 3.
        Dim added = lo.ListRows.Add().Range
        added.Cells(1, 3).Value = "d"
        added.Cells(1, 4).Value = 4.0
        DbChangeCache.Update(lo, added)
    End Sub

    ''' <summary>
    ''' This is the database after EditTable's changes are saved: b renamed, c gone, and d added
    ''' with id 4.
    ''' </summary>
    Private Const Edited As String = "1,a,1;2,it's,2;4,d,4"

    <Theory>
    <InlineData("PostgreSQL")>
    <InlineData("MariaDB")>
    Public Sub SavesAChangedCellAnAddedRowAndADeletedRow(server As String)
        Dim sd = InsertTable(server)
        EditTable(sd)
        Dim message As String = Nothing
        Assert.True(DbDataTable.SaveChanges(sd, True, False, message), message)
        Assert.Equal(Edited, Run(server))

        Dim values = CType(sd.ListObject.DataBodyRange.Value, Object(,))
        ' The sheet is checked too. Rows are sorted numerically by the id column (2), so their
        ' order in the sheet does not matter, and they are formatted invariantly, so 4.0 prints as
        ' 4. The added row's id must have come back into the sheet.
        Assert.Equal(Edited, String.Join(";", Enumerable.Range(1, values.GetUpperBound(0)).OrderBy(Function(r) CDbl(values(r, 2))).
            Select(Function(r) String.Format(CultureInfo.InvariantCulture, "{0},{1},{2}", values(r, 2), values(r, 3), values(r, 4)))))
    End Sub

    ''' <summary>
    ''' A value the column's type can't take goes to the server as it is, and the save fails with
    ''' the server's message.
    ''' </summary>
    <Theory>
    <InlineData("PostgreSQL")>
    <InlineData("MariaDB")>
    Public Sub AValueTheColumnCannotTakeFailsWithTheServersMessage(server As String)
        Dim sd = InsertTable(server)
        ' Cell (1, 4) is the first row's qty, and "abc" is not an integer.
        Dim cell = sd.ListObject.DataBodyRange.Cells(1, 4)
        cell.Value = "abc"
        DbChangeCache.Update(sd.ListObject, cell)
        Dim message As String = Nothing
        ' The save fails, the server's message contains the value, and the database keeps its
        ' three original rows.
        Assert.False(DbDataTable.SaveChanges(sd, True, False, message))
        Assert.Contains("abc", message)
        Assert.Equal("1,a,1;2,b,2;3,c,3", Run(server))
    End Sub

    <Theory>
    <InlineData("PostgreSQL")>
    <InlineData("MariaDB")>
    Public Sub SavesThroughProceduresAndSqlCode(server As String)
        ' Insert and update go through the procedures by name, and the delete is SQL code whose
        ' @id takes the deleted row's id. The result matches a plain save.
        Dim sd = InsertTable(server, "ds_items_insert", "ds_items_update", "DELETE FROM ds_items WHERE id = @id")
        EditTable(sd)
        Dim message As String = Nothing
        Assert.True(DbDataTable.SaveChanges(sd, True, False, message), message)
        Assert.Equal(Edited, Run(server))
    End Sub

    <Theory>
    <InlineData("PostgreSQL")>
    <InlineData("MariaDB")>
    Public Sub MergesTheTableRowsIntoTheTable(server As String)
        Dim sd = InsertTable(server)
        EditTable(sd)
        ' The registry setting is saved here and restored in Finally, because it outlives this
        ' test.
        Dim singleLine = AppReg.DbRegistry.GenerateSingleLineSQL
        Try
            For Each setting In {True, False}
                AppReg.DbRegistry.GenerateSingleLineSQL = setting
                Dim sql = sd.GetSaveChangesSQL(DbNamedCells.GetContextValues(sd.Worksheet), True)
                ' For the three changes, the generated SQL has 3 lines with single-line SQL on and
                ' 9 with it off; empty lines are not counted.
                Assert.Equal(If(setting, 3, 9), sql.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries).Length)
            Next
        Finally
            AppReg.DbRegistry.GenerateSingleLineSQL = singleLine
        End Try
        Dim message As String = Nothing
        ' The third argument, True, merges: the sheet's rows are written into the table, but c,
        ' deleted only in the sheet, stays in the database beside b's change and the new d.
        Assert.True(DbDataTable.SaveChanges(sd, True, True, message), message)
        Assert.Equal("1,a,1;2,it's,2;3,c,3;4,d,4", Run(server))
    End Sub

    <Theory>
    <InlineData("PostgreSQL")>
    <InlineData("MariaDB")>
    Public Sub SqlDebugLogsTheShownSqlAndSavingTheLogRunsIt(server As String)
        Dim sd = InsertTable(server)
        EditTable(sd)
        ' With SQL debug on, the save logs its commands to the debug log sheet rather than running
        ' them, so the database stays unchanged.
        DbSheets.SqlDebugEnabled(sd.Workbook) = True
        Dim shown = sd.GetSaveChangesSQL(DbNamedCells.GetContextValues(sd.Worksheet), False)
        Dim message As String = Nothing
        Assert.True(DbDataTable.SaveChanges(sd, True, False, message), message)
        Assert.Equal("1,a,1;2,b,2;3,c,3", Run(server))

        Dim log = CType(sd.Workbook.Worksheets("SaveToDB_SQLDebug"), Worksheet)
        ' Rows 3 to 5 of column D hold the three logged commands. Joined with a CRLF after each,
        ' they equal the SQL shown before the save.
        Assert.Equal(shown, String.Concat(CType(log.Range("D3:D5").Value, Object(,)).Cast(Of Object).Select(Function(sql) sql & vbCrLf)))
        DbCache.SaveToDb(log)
        ' Saving the log runs each command and marks it Yes in column E; only then does the
        ' database reach Edited.
        Assert.Equal({"Yes", "Yes", "Yes"}, CType(log.Range("E3:E5").Value, Object(,)).Cast(Of Object))
        Assert.Equal(Edited, Run(server))
    End Sub

    ''' <summary>With the log's header row deleted, the log starts below where the header goes back, so saving the log runs every logged command.</summary>
    <Theory>
    <InlineData("PostgreSQL")>
    Public Sub SqlDebugLogWithoutItsHeaderRowRunsEveryLoggedCommand(server As String)
        Dim sd = InsertTable(server)
        EditTable(sd)
        DbSheets.SqlDebugEnabled(sd.Workbook) = True
        Dim log = CType(sd.Workbook.Worksheets("SaveToDB_SQLDebug"), Worksheet)
        ' Row 2 is the log's header row, and it is deleted before the save writes to the log.
        log.Rows(2).Delete()
        Dim message As String = Nothing
        Assert.True(DbDataTable.SaveChanges(sd, True, False, message), message)
        Assert.Equal("1,a,1;2,b,2;3,c,3", Run(server))

        ' Every logged command still runs without the header, giving Edited.
        DbCache.SaveToDb(log)

        Assert.Equal(Edited, Run(server))
    End Sub

    ''' <summary>
    ''' Exports the table as a user does through Save Table Data As, or its query's data through
    ''' Save Query Data As, choosing the file type whose description holds the given words, and
    ''' returns the text of the file.
    ''' </summary>
    Private Shared Function ExportTable(sd As DbListObject, queryData As Boolean, ParamArray fileType() As String) As String
        ' The name is unique and has no extension. The dialog adds the extension of the chosen
        ' type, so the file is found by prefix afterwards.
        Dim fileName = Path.Combine(DataTestWorkbook.Folder, "ds_" & Guid.NewGuid().ToString("N"))
        ' Mono's save dialog now and then closes by itself before it can be answered; the export is
        ' then asked for again.
        Dim answered As Boolean = False
        ' Up to five attempts are made. Each one starts a 100 ms WinForms timer that looks for the
        ' open save dialog while the export shows it modally, and stops once the dialog is
        ' answered.
        For attempt As Integer = 1 To 5
            Using timer As New WinForms.Timer With {.Interval = 100}
                AddHandler timer.Tick,
                    Sub()
                        For Each form In WinForms.Application.OpenForms.Cast(Of WinForms.Form)().ToList()
                            ' A form belongs to a file dialog when its private owner field holds a
                            ' FileDialog; hidden forms are passed over.
                            Dim dialog = TryCast(form.GetType().GetField("owner", BindingFlags.NonPublic Or BindingFlags.Instance)?.GetValue(form), WinForms.FileDialog)
                            If dialog Is Nothing OrElse Not form.Visible Then Continue For
                            ' The timer is stopped first, so later ticks do not act on the same
                            ' dialog again.
                            timer.Stop()
                            answered = True
                            Dim control = Function(name As String) GetType(WinForms.FileDialog).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(dialog)
                            Dim types = CType(control("fileTypeComboBox"), WinForms.ComboBox)
                            ' Selects the first file type whose description holds every given
                            ' word, for example CSV, UTF-8 and Semicolon. First throws if no type
                            ' matches.
                            types.SelectedIndex = Enumerable.Range(0, types.Items.Count).First(Function(i) fileType.All(Function(word) types.Items(i).ToString().Contains(word)))
                            CType(control("fileNameComboBox"), WinForms.ComboBox).Text = fileName
                            ' Typing the file name and clicking the save button closes the modal
                            ' dialog and lets the export go on.
                            CType(control("openSaveButton"), WinForms.Button).PerformClick()
                        Next
                    End Sub
                timer.Start()
                If queryData Then
                    DbSaveAs.SaveQueryDataAs(sd, Nothing)
                Else
                    DbSaveAs.SaveTableDataAs(sd)
                End If
            End Using
            ' A dialog that closed before the timer saw it leaves answered False, so the export is
            ' asked for again.
            If answered Then Exit For
        Next
        ' Single requires exactly one file with this prefix. The file is read and then deleted, so
        ' the folder does not grow.
        fileName = Directory.GetFiles(DataTestWorkbook.Folder, Path.GetFileName(fileName) & "*").Single()
        Dim text = File.ReadAllText(fileName)
        File.Delete(fileName)
        Return text
    End Function

    <Fact>
    Public Sub ExportsTheTableAndItsQueryDataAsCsvAndHtmlWithoutTheHiddenRowNumbers()
        Dim sd = InsertTable("PostgreSQL")
        Dim csv = ExportTable(sd, False, "CSV", "UTF-8", "Semicolon")
        ' The CSV holds the header and three rows, separated by semicolons, with a CRLF after
        ' every line and no row-number column.
        Assert.Equal("id;name;qty" & vbCrLf & "1;a;1" & vbCrLf & "2;b;2" & vbCrLf & "3;c;3" & vbCrLf, csv)
        ' Saving the query's data gives the same text as saving the table, and the same holds for
        ' the HTML below.
        Assert.Equal(csv, ExportTable(sd, True, "CSV", "UTF-8", "Semicolon"))
        Dim html = ExportTable(sd, False, "Web Page")
        Assert.Contains("<title>public.ds_items</title>", html)
        Assert.Contains("<tr><td>1</td><td>a</td><td>1</td></tr>", html)
        Assert.Equal(html, ExportTable(sd, True, "Web Page"))
    End Sub

    <Theory>
    <InlineData("PostgreSQL")>
    <InlineData("MariaDB")>
    Public Sub ExportsAnInsertScriptThatRestoresTheTable(server As String)
        ' "with Identities" keeps the ids in the script. The script is split at semicolons and run
        ' after all rows are deleted, and the rows come back with ids 1 to 3.
        Dim script = ExportTable(InsertTable(server), False, "INSERT", "with Identities")
        Assert.Equal("1,a,1;2,b,2;3,c,3", Run(server, {"DELETE FROM ds_items"}.Concat(script.Split(";"c)).ToArray()))
    End Sub

    <Theory>
    <InlineData("PostgreSQL")>
    <InlineData("MariaDB")>
    Public Sub RestoresATableFormatFromTheWorkbookAndTheDatabase(server As String)
        Dim sd = InsertTable(server)
        ' Column 4 of the list is qty.
        Dim qty = sd.ListObject.ListColumns(4).DataBodyRange
        qty.NumberFormat = "0.00"
        ' Loads the workbook's list of table formats and picks the entry for this list object.
        Dim listed = Function()
                         Dim formats As New List(Of Forms.DbTableFormatInfo)
                         Forms.DbTableFormatInfo.Load(sd.Workbook, formats)
                         Return formats.Single(Function(f) f.ListObject IsNot Nothing AndAlso f.ListObject.Name = sd.ListObject.Name)
                     End Function
        Dim format = listed()
        Dim sheets = Function() String.Join(" ", sd.Workbook.Worksheets.Cast(Of Worksheet).Select(Function(sheet) sheet.Name))
        Dim sheetsBefore = sheets()

        ' The format is kept in the workbook, the number format is reset, and then it is restored
        ' from the workbook copy.
        format.SaveInWorkbook()
        qty.NumberFormat = "General"
        format.LoadFromWorkbook()
        Assert.Equal("0.00", qty.NumberFormat)
        ' The restore ran to its end, which deletes the sheet it adapts name's highlight formula on.
        Assert.Equal(sheetsBefore, sheets())

        ' SaveInDatabase(False) stores the format on the server and ClearInWorkbook removes the
        ' workbook copy; the listed entry then reports SavedInDB.
        Assert.True(format.SaveInDatabase(False), DbLoader.LastMessage)
        format.ClearInWorkbook()
        Assert.True(listed().SavedInDB)
        qty.NumberFormat = "General"
        ' The format is brought back from the database, then LoadFromWorkbook runs as after the
        ' workbook save, and qty reads 0.00 again.
        Assert.True(format.LoadFromDatabase(), DbLoader.LastMessage)
        format.LoadFromWorkbook()
        Assert.Equal("0.00", qty.NumberFormat)
    End Sub

End Class
