' Stand-in for the Excel program: it creates the Application, loads the add-in as the VSTO runtime does,
' connects the worksheet functions, serves the ribbon, and does what a user types, one command a line.

Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports Excel = Microsoft.Office.Interop.Excel

Namespace ExcelHost

    ''' <summary>The Excel program with the add-in loaded, driven by typed commands.</summary>
    Public NotInheritable Class Host

        Private Const HelpText As String =
"ribbon                         the ribbon's controls: label, hidden/disabled, pressed, text, selected item
click <id>                     press a ribbon button, or toggle a ribbon check box
choose <id> [item]             list, or choose by label or index, the items of a drop-down, combo box or dynamic menu
text <id> <text>               type text into a ribbon combo box or edit box
type <cell> <value|=formula>   type into a cell of the active sheet (the add-in's worksheet functions are computed)
select <range>                 select a range of the active sheet
doubleclick <cell>             double-click a cell
rightclick <cell> [caption]    right-click a cell: list its context menu, or choose the item with the caption
refresh                        refresh the query of the table at the active cell, as Data > Refresh does
answer <text>                  what to answer the add-in's next input box (a range address where it asks for cells),
                               or its next message box (a button's caption: Yes, No, Cancel)
sheet add [name] | rename <name> | delete [name] | activate <name> | copy
workbook new | open <file> | save [file] | close | activate <name>
macro <method> [arg, ...]      call Application.COMAddIns(""SaveToDB"").Object as a macro does (Options.<member>: its options)
table <range>                  make an Excel table of a range whose first row holds the headers (Insert > Table)
pivot <source> <cell> <row field> <data field>
                               make a pivot table of a range or table at a cell, with a row field and the sum of a
                               data field (Insert > PivotTable)
pivotfield <cell> <field> row|column|page|data|hidden | show|hide <item>
                               put a field of the pivot table at a cell in an area or take it out, or show or hide
                               one of its items (the field list, the row label filter)
print                          the active sheet's used range without hidden rows, its tables and pivot tables, the workbook's names and sheets
help                           this list
quit                           close the workbooks without saving, shut the add-in down and exit
Arguments are written as in a formula: ""text"", numbers, TRUE/FALSE, cell references; ranges, tables,
pivot tables, sheets and workbooks by address or name. A message box the add-in shows is printed and its default button (or the one answered) pressed."

        Private ReadOnly _Output As TextWriter
        Private ReadOnly _Application As Excel.Application
        Private ReadOnly _Functions As New SaveToDB.XLFunctions()
        Private _AddIn As Microsoft.Office.Tools.AddInBase
        Private _Ribbon As HostRibbon

        Private Sub New(output As TextWriter, application As Excel.Application)
            _Output = output
            _Application = If(application, New Excel.Application())
        End Sub

        <STAThread>
        Public Shared Sub Main()
            Environment.ExitCode = Run(Console.In, Console.Out)
        End Sub

        ''' <summary>Starts Excel with the add-in, does the commands read from input until quit or the end
        ''' of input, and shuts the add-in down. Returns the number of commands that failed. An application
        ''' given is Excel started with the workbooks it has open.</summary>
        Public Shared Function Run(input As TextReader, output As TextWriter, Optional application As Excel.Application = Nothing) As Integer
            Dim host As New Host(output, application)
            Dim failures As Integer = host.Start()
            ' Lines are read on another thread so that forms the add-in leaves open keep working between commands.
            Dim lines As New BlockingCollection(Of String)
            Dim reader As New Threading.Thread(
                Sub()
                    Dim line As String = input.ReadLine()
                    While line IsNot Nothing
                        lines.Add(line)
                        line = input.ReadLine()
                    End While
                    lines.CompleteAdding()
                End Sub) With {.IsBackground = True}
            reader.Start()
            ' Excel's message loop always runs: results the add-in shows later appear, closed forms go, and a
            ' pane's controls get their keys preprocessed (ProcessCmdKey), which Application.DoEvents skips under Mono.
            Dim messageLoop As New System.Windows.Forms.ApplicationContext()
            Using watcher As New System.Windows.Forms.Timer With {.Interval = 100}, commands As New System.Windows.Forms.Timer With {.Interval = 10}
                AddHandler watcher.Tick, Sub() host.AnswerMessageBoxes()
                AddHandler commands.Tick,
                    Sub()
                        Dim line As String = Nothing
                        If Not lines.TryTake(line) Then
                            If lines.IsCompleted Then messageLoop.ExitThread()
                            Return
                        End If
                        commands.Stop()
                        Try
                            If Not host.Execute(line) Then messageLoop.ExitThread() : Return
                        Catch ex As Exception
                            failures += host.Report(ex)
                        End Try
                        commands.Start()
                    End Sub
                watcher.Start()
                commands.Start()
                System.Windows.Forms.Application.Run(messageLoop)
            End Using
            Try
                ' Excel closes its workbooks (without saving here) before it shuts the add-ins down.
                For Each book As Excel.Workbook In host._Application.Workbooks.Cast(Of Excel.Workbook).ToArray()
                    book.Close(False)
                Next
                host._AddIn?.OnShutdown()
                host._Functions.OnDisconnection(Extensibility.ext_DisconnectMode.ext_dm_HostShutdown, Nothing)
            Catch ex As Exception
                failures += host.Report(ex)
            End Try
            Return failures
        End Function

        ''' <summary>Prints each message box the add-in shows and presses the button answer names, or else its
        ''' default button, as a user reading it presses Enter. (Mono's message box form keeps its text in the
        ''' field msgbox_text and focuses its default button.)</summary>
        Private Sub AnswerMessageBoxes()
            For Each box As System.Windows.Forms.Form In System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form).ToArray()
                Dim text As FieldInfo = box.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
                If text Is Nothing OrElse box.AcceptButton Is Nothing Then Continue For
                _Output.WriteLine("message: " & String.Join(" ", CStr(text.GetValue(box)).Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)))
                Dim answered As System.Windows.Forms.Button = box.Controls.OfType(Of System.Windows.Forms.Button).FirstOrDefault(Function(b) String.Equals(b.Text.Replace("&", ""), _Application.InputBoxAnswer, StringComparison.OrdinalIgnoreCase))
                If answered IsNot Nothing Then _Application.InputBoxAnswer = Nothing
                CType(If(answered, If(TryCast(box.ActiveControl, System.Windows.Forms.Button), box.AcceptButton)), System.Windows.Forms.IButtonControl).PerformClick()
            Next
        End Sub

        ''' <summary>Prints an error (the one inside a reflected call) and counts it.</summary>
        Private Function Report(ex As Exception) As Integer
            While TypeOf ex Is TargetInvocationException AndAlso ex.InnerException IsNot Nothing
                ex = ex.InnerException
            End While
            _Output.WriteLine("error: " & ex.Message)
            Return 1
        End Function

#Region "Start"
        ''' <summary>Loads the add-in as the VSTO runtime does, connects the worksheet functions, loads the
        ''' ribbon and opens a blank workbook if none is open. Returns the number of steps that failed.</summary>
        Private Function Start() As Integer
            Dim failures As Integer = 0
            Dim ribbonObject As Object = Nothing
            Try
                Dim addInType As Type = Type.GetType("SaveToDB.ThisAddIn, SaveToDB")
                If addInType Is Nothing Then
                    _Output.WriteLine("add-in: SaveToDB.ThisAddIn is not in the SaveToDB assembly yet; the ribbon is read from its resource and has no callbacks")
                Else
                    _AddIn = CType(Activator.CreateInstance(addInType, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic, Nothing, New Object() {_Application}, Nothing), Microsoft.Office.Tools.AddInBase)
                    ribbonObject = _AddIn.GetRibbonExtensibilityObject()
                    _AddIn.OnStartup()
                    _Application.COMAddIns.Register("SaveToDB", _AddIn.GetAutomationObject())
                    _Output.WriteLine("add-in: SaveToDB started")
                End If
            Catch ex As Exception
                failures += Report(ex)
            End Try
            _Functions.OnConnection(_Application, Extensibility.ext_ConnectMode.ext_cm_AfterStartup, Nothing, Nothing)
            Try
                _Ribbon = New HostRibbon(ribbonObject, _Output)
            Catch ex As Exception
                failures += Report(ex)
            End Try
            If _Application.Workbooks.Count = 0 Then _Application.Workbooks.Add()
            Return failures
        End Function
#End Region

#Region "Commands"
        ''' <summary>Does one typed command; False for quit.</summary>
        Private Function Execute(line As String) As Boolean
            Dim rest As String = Nothing
            Dim command As String = FirstWord(line, rest).ToLowerInvariant()
            Dim argument As String = Nothing
            Select Case command
                Case ""
                Case "help" : _Output.WriteLine(HelpText)
                Case "quit" : Return False
                Case "ribbon" : Ribbon.Print()
                Case "click" : Ribbon.Click(rest)
                Case "choose" : Ribbon.Choose(FirstWord(rest, argument), argument)
                Case "text" : Ribbon.TypeText(FirstWord(rest, argument), argument)
                Case "type" : TypeInto(ActiveSheet.Range(FirstWord(rest, argument)), argument)
                Case "select" : ActiveSheet.Range(rest).Select()
                Case "doubleclick" : DoubleClick(ActiveSheet.Range(rest))
                Case "rightclick" : RightClick(ActiveSheet.Range(FirstWord(rest, argument)), argument)
                Case "refresh" : RefreshTable()
                Case "answer" : _Application.InputBoxAnswer = rest
                Case "sheet" : SheetCommand(FirstWord(rest, argument).ToLowerInvariant(), argument)
                Case "workbook" : WorkbookCommand(FirstWord(rest, argument).ToLowerInvariant(), argument)
                Case "macro" : Macro(FirstWord(rest, argument), argument)
                Case "table" : ActiveSheet.ListObjects.Add(Excel.XlListObjectSourceType.xlSrcRange, ActiveSheet.Range(rest), , Excel.XlYesNoGuess.xlYes)
                Case "pivot" : Pivot(rest.Split({" "c}, StringSplitOptions.RemoveEmptyEntries))
                Case "pivotfield" : PivotField(rest.Split({" "c}, StringSplitOptions.RemoveEmptyEntries))
                Case "print" : PrintSheet()
                Case Else : Throw New ArgumentException("unknown command '" & command & "'; type help")
            End Select
            Return True
        End Function

        ''' <summary>The first word of a line; the rest, trimmed, goes to rest.</summary>
        Private Shared Function FirstWord(line As String, ByRef rest As String) As String
            Dim text As String = line.Trim()
            Dim space As Integer = text.IndexOfAny({" "c, ControlChars.Tab})
            rest = If(space < 0, "", text.Substring(space + 1).Trim())
            Return If(space < 0, text, text.Substring(0, space))
        End Function

        Private ReadOnly Property Ribbon As HostRibbon
            Get
                If _Ribbon Is Nothing Then Throw New InvalidOperationException("the add-in has no ribbon")
                Return _Ribbon
            End Get
        End Property

        Private ReadOnly Property ActiveSheet As Excel.Worksheet
            Get
                Dim sheet As Excel.Worksheet = TryCast(_Application.ActiveSheet, Excel.Worksheet)
                If sheet Is Nothing Then Throw New InvalidOperationException("no workbook is open")
                Return sheet
            End Get
        End Property

        ''' <summary>Types a value or formula into a cell; a call of one of the add-in's worksheet
        ''' functions is computed and its result written, as Excel's calculation does.</summary>
        Private Sub TypeInto(target As Excel.Range, value As String)
            Dim formula As Match = Regex.Match(value, "^=\s*(\w+)\s*\((.*)\)\s*$")
            Dim method As MethodInfo = If(formula.Success, GetType(SaveToDB.XLFunctions).GetMethod(formula.Groups(1).Value, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase), Nothing)
            If method Is Nothing Then
                _Application.TypeValue(target, value)
            Else
                target.Value = method.Invoke(_Functions, Arguments(method, formula.Groups(2).Value))
            End If
        End Sub

        ''' <summary>Makes a pivot table of a range or table at a cell, with a row field and the sum of a data field,
        ''' as Insert > PivotTable does; its cache keeps a table by name and a range as a sheet address.</summary>
        Private Sub Pivot(words As String())
            If words.Length <> 4 Then Throw New ArgumentException("pivot <source> <cell> <row field> <data field>")
            Dim source As Excel.Range = ActiveSheet.Range(words(0))
            Dim data As String = If(String.Equals(source.ListObject?.Name, words(0), StringComparison.OrdinalIgnoreCase), words(0), source.Worksheet.Name & "!" & source.Address())
            Dim table As Excel.PivotTable = CType(ActiveSheet.Parent, Excel.Workbook).PivotCaches().Create(Excel.XlPivotTableSourceType.xlDatabase, data).CreatePivotTable(_Application.Range(words(1)))
            CType(table.PivotFields(words(2)), Excel.PivotField).Orientation = Excel.XlPivotFieldOrientation.xlRowField
            table.AddDataField(table.PivotFields(words(3)), "Sum of " & words(3), Excel.XlConsolidationFunction.xlSum)
            table.RefreshTable()
        End Sub

        ''' <summary>Acts on a field of the pivot table at a cell as Excel's field list and row label filter do: puts
        ''' it in the rows, columns, page or data area or takes it out, or shows or hides one of its items (an
        ''' item of a page field as with Select Multiple Items).</summary>
        Private Sub PivotField(words As String())
            If words.Length < 3 Then Throw New ArgumentException("pivotfield <cell> <field> row|column|page|data|hidden | show|hide <item>")
            Dim target As Excel.Range = ActiveSheet.Range(words(0))
            Dim table As Excel.PivotTable = CType(ActiveSheet.PivotTables(), Excel.PivotTables).Cast(Of Excel.PivotTable).FirstOrDefault(Function(pt) _Application.Intersect(target, pt.TableRange2) IsNot Nothing)
            If table Is Nothing Then Throw New InvalidOperationException(words(0) & " is not in a pivot table")
            Dim field As Excel.PivotField = CType(table.PivotFields(words(1)), Excel.PivotField)
            Select Case words(2).ToLowerInvariant()
                Case "row" : field.Orientation = Excel.XlPivotFieldOrientation.xlRowField
                Case "column" : field.Orientation = Excel.XlPivotFieldOrientation.xlColumnField
                Case "page" : field.Orientation = Excel.XlPivotFieldOrientation.xlPageField
                Case "data" : table.AddDataField(field)
                Case "hidden" : field.Orientation = Excel.XlPivotFieldOrientation.xlHidden
                Case "show", "hide"
                    If field.Orientation = Excel.XlPivotFieldOrientation.xlPageField Then field.EnableMultiplePageItems = True
                    CType(field.PivotItems(String.Join(" ", words.Skip(3))), Excel.PivotItem).Visible = words(2).ToLowerInvariant() = "show"
                Case Else : Throw New ArgumentException("pivotfield <cell> <field> row|column|page|data|hidden | show|hide <item>")
            End Select
        End Sub

        ''' <summary>Refreshes the query of the table at the active cell, as Data > Refresh does.</summary>
        Private Sub RefreshTable()
            Dim table As Excel.ListObject = _Application.ActiveCell.ListObject
            If table?.QueryTable Is Nothing Then Throw New InvalidOperationException("the active cell is not in a table with a query")
            table.QueryTable.Refresh(False)
        End Sub

        ''' <summary>Selects the cell and double-clicks it.</summary>
        Private Sub DoubleClick(target As Excel.Range)
            target.Select()
            If _Application.RaiseSheetBeforeDoubleClick(target.Worksheet, target) Then _Output.WriteLine("double-click handled by the add-in")
        End Sub

        ''' <summary>Selects the cell and right-clicks it; lists the context menu, or chooses the item with the caption.</summary>
        Private Sub RightClick(target As Excel.Range, caption As String)
            If _Application.Intersect(target, CType(_Application.Selection, Excel.Range)) Is Nothing Then target.Select()
            If _Application.RaiseSheetBeforeRightClick(target.Worksheet, target) Then
                _Output.WriteLine("right-click handled by the add-in")
                Return
            End If
            Dim items As New List(Of KeyValuePair(Of String, Microsoft.Office.Core.CommandBarControl))
            Dim inPivotTable As Boolean = CType(target.Worksheet.PivotTables(), Excel.PivotTables).Cast(Of Excel.PivotTable).Any(Function(pt) _Application.Intersect(target, pt.TableRange2) IsNot Nothing)
            AddMenuItems(_Application.CommandBars(If(inPivotTable, "PivotTable Context Menu", If(target.ListObject Is Nothing, "Cell", "List Range Popup"))).Controls, "", items)
            If caption = "" Then
                For Each item In items
                    _Output.WriteLine("  " & item.Key)
                Next
                Return
            End If
            Dim chosen = items.FirstOrDefault(Function(item) String.Equals(item.Key, caption, StringComparison.OrdinalIgnoreCase))
            If chosen.Value Is Nothing Then Throw New ArgumentException("the context menu has no item '" & caption & "'")
            chosen.Value.Execute()
        End Sub

        ''' <summary>The visible items of a context menu by caption, without '&amp;'; items of a submenu as "Submenu > Item".</summary>
        Private Shared Sub AddMenuItems(controls As Microsoft.Office.Core.CommandBarControls, prefix As String, items As List(Of KeyValuePair(Of String, Microsoft.Office.Core.CommandBarControl)))
            For Each control As Microsoft.Office.Core.CommandBarControl In controls
                If Not control.Visible OrElse String.IsNullOrEmpty(control.Caption) Then Continue For
                Dim caption As String = prefix & control.Caption.Replace("&", "")
                If TypeOf control Is Microsoft.Office.Core.CommandBarPopup Then
                    AddMenuItems(CType(control, Microsoft.Office.Core.CommandBarPopup).Controls, caption & " > ", items)
                Else
                    items.Add(New KeyValuePair(Of String, Microsoft.Office.Core.CommandBarControl)(caption, control))
                End If
            Next
        End Sub

        Private Sub SheetCommand(verb As String, name As String)
            Dim book As Excel.Workbook = ActiveSheet.Parent
            Select Case verb
                Case "add"
                    Dim sheet As Excel.Worksheet = book.Sheets.Add()
                    If name <> "" Then sheet.Name = name
                Case "rename" : ActiveSheet.Name = name
                Case "delete" : CType(If(name = "", ActiveSheet, book.Sheets(name)), Excel.Worksheet).Delete()
                Case "activate" : CType(book.Sheets(name), Excel.Worksheet).Activate()
                Case "copy" : ActiveSheet.Copy(After:=ActiveSheet)
                Case Else : Throw New ArgumentException("sheet add [name] | rename <name> | delete [name] | activate <name> | copy")
            End Select
        End Sub

        Private Sub WorkbookCommand(verb As String, name As String)
            Select Case verb
                Case "new" : _Application.Workbooks.Add()
                Case "open" : _Application.Workbooks.Open(name)
                Case "save"
                    If name = "" Then ActiveSheet.Parent.Save() Else ActiveSheet.Parent.SaveAs(name)
                Case "close" : CType(ActiveSheet.Parent, Excel.Workbook).Close(False)
                Case "activate" : _Application.Workbooks(name).Activate()
                Case Else : Throw New ArgumentException("workbook new | open <file> | save [file] | close | activate <name>")
            End Select
        End Sub

        ''' <summary>Calls a method of the add-in's automation object by name, as a macro does, and prints the result.</summary>
        Private Sub Macro(name As String, text As String)
            Dim utilities As Object = _Application.COMAddIns("SaveToDB").Object
            ' Options.Member: a member of the options object the automation object hands out.
            If name.StartsWith("Options.", StringComparison.OrdinalIgnoreCase) Then
                utilities = utilities.Options
                name = name.Substring(8)
            End If
            Dim count As Integer = SplitArguments(text).Count
            Dim method As MethodInfo = utilities.GetType().GetMethods().FirstOrDefault(Function(m) String.Equals(m.Name, name, StringComparison.OrdinalIgnoreCase) AndAlso m.GetParameters().Length >= count)
            If method Is Nothing Then Throw New MissingMethodException(utilities.GetType().FullName, name)
            _Output.WriteLine(Show(method.Invoke(utilities, Arguments(method, text))))
        End Sub

        Private Shared Function Show(value As Object) As String
            If TypeOf value Is Array Then Return String.Join(", ", CType(value, Array).Cast(Of Object).Select(AddressOf Show))
            Return If(value Is Nothing, "(nothing)", Convert.ToString(value, CultureInfo.InvariantCulture))
        End Function

        ''' <summary>The active sheet's used range (row number, then each cell's text), tables, pivot tables and the workbook's names.</summary>
        Private Sub PrintSheet()
            Dim sheet As Excel.Worksheet = ActiveSheet
            Dim book As Excel.Workbook = sheet.Parent
            Dim used As Excel.Range = sheet.UsedRange
            _Output.WriteLine(book.Name & " [" & sheet.Name & "] " & used.Address(False, False) & "; sheets: " & String.Join(", ", book.Sheets.Cast(Of Object).Select(Function(s) CStr(s.Name) & If(CInt(s.Visible) = Excel.XlSheetVisibility.xlSheetVisible, "", " (hidden)"))))
            For r As Integer = 1 To used.Rows.Count
                Dim row As Integer = r
                If CBool(sheet.Rows(used.Row + row - 1).Hidden) Then Continue For
                _Output.WriteLine(String.Join(ControlChars.Tab, {CStr(used.Row + row - 1)}.Concat(Enumerable.Range(1, used.Columns.Count).Select(Function(c) CStr(used.Cells(row, c).Text)))))
            Next
            For Each table As Excel.ListObject In sheet.ListObjects
                _Output.WriteLine("table " & table.Name & " " & table.Range.Address(False, False))
            Next
            For Each pivot As Excel.PivotTable In CType(sheet.PivotTables(), Excel.PivotTables)
                _Output.WriteLine("pivot " & pivot.Name & " " & pivot.TableRange2.Address(False, False))
            Next
            For Each name As Excel.Name In book.Names
                _Output.WriteLine("name " & name.Name & " " & CStr(name.RefersTo))
            Next
        End Sub
#End Region

#Region "Arguments"
        ''' <summary>The arguments of a call written as in a formula, converted to the method's parameter
        ''' types; a missing optional one gets its default.</summary>
        Private Function Arguments(method As MethodInfo, text As String) As Object()
            Dim tokens As List(Of String) = SplitArguments(text)
            Dim parameters As ParameterInfo() = method.GetParameters()
            If tokens.Count > parameters.Length Then Throw New ArgumentException(method.Name & " takes " & parameters.Length & " arguments")
            Return parameters.Select(Function(p, i) If(i < tokens.Count AndAlso tokens(i) <> "", Argument(tokens(i), p.ParameterType), If(p.IsOptional, p.DefaultValue, Nothing))).ToArray()
        End Function

        ''' <summary>Splits at the commas outside quotes.</summary>
        Private Shared Function SplitArguments(text As String) As List(Of String)
            Dim result As New List(Of String)
            If text.Trim() = "" Then Return result
            Dim start As Integer = 0
            Dim quoted As Boolean = False
            For i As Integer = 0 To text.Length
                If i = text.Length OrElse (text(i) = ","c AndAlso Not quoted) Then
                    result.Add(text.Substring(start, i - start).Trim())
                    start = i + 1
                ElseIf text(i) = """"c Then
                    quoted = Not quoted
                End If
            Next
            Return result
        End Function

        ''' <summary>"text", a number, TRUE/FALSE or a cell reference's value; a range, table, sheet or
        ''' workbook by address or name when the parameter asks for one.</summary>
        Private Function Argument(token As String, type As Type) As Object
            Dim quoted As Boolean = token.Length >= 2 AndAlso token.StartsWith("""") AndAlso token.EndsWith("""")
            Dim text As String = If(quoted, token.Substring(1, token.Length - 2).Replace("""""", """"), token)
            If type Is GetType(Excel.Range) Then Return ActiveSheet.Range(text)
            If type Is GetType(Excel.ListObject) Then Return ActiveSheet.ListObjects(text)
            If type Is GetType(Excel.PivotTable) Then Return ActiveSheet.PivotTables(text)
            If type Is GetType(Excel.Worksheet) Then Return ActiveSheet.Parent.Sheets(text)
            If type Is GetType(Excel.Workbook) Then Return _Application.Workbooks(text)
            Dim value As Object = text
            Dim flag As Boolean
            Dim number As Double
            If quoted Then
            ElseIf Boolean.TryParse(text, flag) Then
                value = flag
            ElseIf Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, number) Then
                value = number
            Else
                value = ActiveSheet.Range(text).Value
            End If
            Return If(type Is GetType(Object), value, Convert.ChangeType(value, If(Nullable.GetUnderlyingType(type), type), CultureInfo.InvariantCulture))
        End Function
#End Region

    End Class

End Namespace
