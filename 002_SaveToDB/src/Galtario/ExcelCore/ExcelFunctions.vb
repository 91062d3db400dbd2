Imports Galtario.WinAPI
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Namespace Galtario.ExcelCore
  ''' <summary>Contains Excel custom worksheet functions.</summary>
  ''' <remarks>Excel doesn't like the continuation characters within its custom worksheet
  ''' functions.</remarks>
  Friend NotInheritable Class ExcelFunctions
    ''' <summary>Prevents a default instance of the Galtario.ExcelCore.ExcelFunctions class from being created.</summary>
    Private Sub New()
    End Sub
#Region "Excel worksheet interface functions"
    Friend Shared Function StringToArray(ByVal value As String) As Object
      ' A string must be at most 255 characters long in a cell, yet we want to provide
      ' the param string in its full length. We'll cut this string into 127-character
      ' long substrings. Excel concatenates these substrings if we pass in this array.
      If value Is Nothing Then Return Nothing
      ' This is the number of 127-character pieces, rounded up. For example, 300 characters give 3
      ' pieces of 127, 127 and 46. An empty string gives 0, and the array below is then empty.
      Dim subStringCount As Integer =
        CType(Math.Ceiling(CDbl(value.Length) / 127), Integer)
      Dim subStrings(subStringCount - 1) As Object
      For i As Integer = 0 To subStringCount - 1
        ' Mid is 1-based, and it returns a shorter string for the last piece.
        subStrings(i) = Mid(value, (i * 127) + 1, 127)
      Next
      Return subStrings
    End Function
    ''' <summary>
    ''' Translates an SQL statement into its XlCmdType equivalent.
    ''' </summary>
    ''' <param name="commandText">An SQL statement.</param>
    ''' <returns>Translation result.</returns>
    ''' <remarks>An empty string is treated as a table name.</remarks>
    Friend Shared Function CommandTextToCommandType(ByVal commandText As String) As Microsoft.Office.Interop.Excel.XlCmdType
      If String.IsNullOrEmpty(commandText) Then Return Excel.XlCmdType.xlCmdTable
      Dim s As String = UCase(Trim(commandText))
      ' Matching is by prefix only, so any text that starts with one of these words is sent as
      ' SQL. Everything else is treated as a table name.
      If s.StartsWith("SELECT", StringComparison.OrdinalIgnoreCase) OrElse
        s.StartsWith("EXEC", StringComparison.OrdinalIgnoreCase) OrElse
        s.StartsWith("BEGIN", StringComparison.OrdinalIgnoreCase) OrElse
        s.StartsWith("CALL", StringComparison.OrdinalIgnoreCase) OrElse
        s.StartsWith("WITH", StringComparison.OrdinalIgnoreCase) OrElse
        s.StartsWith("DECLARE", StringComparison.OrdinalIgnoreCase) OrElse
        s.StartsWith("{", StringComparison.Ordinal) Then
        Return Excel.XlCmdType.xlCmdSql
      Else
        Return Excel.XlCmdType.xlCmdTable
      End If
    End Function
    ''' <summary>
    ''' A wrapper function to support strings longer than 255 characters.
    ''' </summary>
    ''' <param name="app">The Application object.</param>
    ''' <param name="lookupValue">The value to find in <paramref name="lookupArray"/>.</param>
    ''' <param name="lookupArray">The range to search.</param>
    ''' <param name="matchType">The way in which Microsoft Excel matches values.</param>
    ''' <returns>
    ''' The relative position of an item in an array, area, or table or Long -1 if the
    ''' search fails.
    ''' </returns>
    Friend Shared Function ApplicationMatch _
      (ByVal app As Excel.Application, ByVal lookupValue As Object,
       ByVal lookupArray As Excel.Range, ByVal matchType As Integer) As Integer
      If TypeOf (lookupValue) Is String Then
        Dim unescapedValue As String = CType(lookupValue, String)
        ' "~" must be escaped first. Otherwise the "~" added before "?" and "*" would itself be
        ' doubled. The escaping turns Excel's MATCH wildcards into literal characters.
        lookupValue = CType(lookupValue, String).Replace("~", "~~") _
                                                .Replace("?", "~?") _
                                                .Replace("*", "~*")
        If CType(lookupValue, String).Length > 255 Then
          ' We have to implement a long string compatible match here.
          Dim ws As Excel.Worksheet = CType(lookupArray.Parent, Excel.Worksheet)
          Dim ur As Excel.Range = ws.UsedRange
          ' This is one row past the last used row. For example, a UsedRange starting at row 3
          ' with 10 rows gives 13.
          Dim lookupBottomRow As Integer = ur.Row + ur.Rows.Count
          ur = Nothing
          ' lookupBottomRow is at least 2, so this range always spans two or more cells. Its Value
          ' is then a 1-based two-dimensional array and the cast holds. The range starts at row 1,
          ' so the index below is the worksheet row number, turned into a position in lookupArray.
          Dim values(,) As Object = CType(
            app.Range(ws.Cells(1, lookupArray.Column), ws.Cells(lookupBottomRow, lookupArray.Column)).Value,
            Object(,))
          Dim k As String = unescapedValue
          For i As Integer = lookupArray.Row To Math.Min(values.GetLength(0), lookupArray.Row + lookupArray.Rows.Count - 1)
            If TypeOf (values(i, 1)) Is String AndAlso
              CType(values(i, 1), String).Length > 1 AndAlso
              String.Equals(CType(values(i, 1), String), k, StringComparison.Ordinal) Then
              Return i - lookupArray.Row + 1
            End If
          Next
          Return -1
        End If
      End If
      Dim matchResult As Object = app.Match(lookupValue, lookupArray, matchType)
      If TypeOf (matchResult) Is Integer AndAlso CType(matchResult, Integer) < 1 Then Return -1
      Return CType(matchResult, Integer)
    End Function
    Friend Shared Sub ApplicationCutCopyModeFalse(ByVal app As Excel.Application)
      ' Assigning 0 is the same as setting CutCopyMode to False, which ends a pending cut or copy.
      app.CutCopyMode = CType(0, Excel.XlCutCopyMode)
    End Sub
    Friend Shared Function GetFormatConditionType(ByVal fc As Object) As Integer
      Return CType(fc.Type, Integer)
    End Function
    Friend Shared Function GetSheetApplication(ByVal sh As Object) As Excel.Application
      If sh Is Nothing Then Return Nothing
      Return CType(sh.Application, Excel.Application)
    End Function
    ''' <summary>
    ''' Returns whether the provided worksheet is a chart or a regular worksheet.
    ''' </summary>
    ''' <param name="sh">The worksheet object.</param>
    ''' <returns>Either XlSheetType.xlWorksheet or XlSheetType.xlChart.</returns>
    ''' <remarks>
    ''' This function calls a late-binding property on purpose, as the underlying objects
    ''' are two different types of objects, which otherwise had to be handled separately.
    ''' </remarks>
    Friend Shared Function GetSheetType(ByVal sh As Object) As Excel.XlSheetType
      ' A missing sheet is reported as a regular worksheet.
      If sh Is Nothing Then Return Excel.XlSheetType.xlWorksheet
      Return CType(sh.Type, Excel.XlSheetType)
    End Function
    ''' <summary>
    ''' Returns the name of a worksheet.
    ''' </summary>
    ''' <param name="sh">The worksheet object.</param>
    ''' <returns>The name of the worksheet.</returns>
    ''' <remarks>
    ''' This function calls a late-binding property on purpose, as the underlying objects
    ''' are two different types of objects, which otherwise had to be handled separately.
    ''' </remarks>
    Friend Shared Function GetSheetName(ByVal sh As Object) As String
      If sh Is Nothing Then Return Nothing
      Return CType(sh.Name, String)
    End Function
    ''' <summary>
    ''' Also retrieves the parent workbook of a chart.
    ''' </summary>
    ''' <param name="sh">The worksheet object.</param>
    ''' <returns>The worksheet’s workbook.</returns>
    ''' <remarks>
    ''' This function calls a late-binding property on purpose, as the underlying objects
    ''' are two different types of objects, which otherwise had to be handled separately.
    ''' </remarks>
    Friend Shared Function GetSheetWorkbook(ByVal sh As Object) As Excel.Workbook
      If sh Is Nothing Then Return Nothing
      Return CType(sh.Parent, Excel.Workbook)
    End Function
    ''' <summary>
    ''' Also activates a chart sheet.
    ''' </summary>
    ''' <param name="sh">The worksheet object to activate.</param>
    Friend Shared Sub SheetActivate(ByVal sh As Object)
      If sh Is Nothing Then
        Exit Sub
      Else
        sh.Activate()
      End If
    End Sub
    ''' <summary>
    ''' Checks regular worksheets only.
    ''' </summary>
    ''' <param name="wb">The workbook</param>
    ''' <param name="sheetName">The name of the worksheet to review.</param>
    ''' <returns>A Boolean value indicating whether there is a worksheet with
    ''' the provided name in <paramref name="wb"/>.
    ''' </returns>
    Friend Shared Function WorksheetExists(ByVal wb As Excel.Workbook,
                                           ByVal sheetName As String) As Boolean
      If wb Is Nothing Then
        Return False
      Else
        For Each ws As Excel.Worksheet In wb.Worksheets
          If ws.Name = sheetName Then Return True
        Next
        Return False
      End If
    End Function
    ''' <summary>
    ''' Checks chart sheets only.
    ''' </summary>
    ''' <param name="wb">The workbook</param>
    ''' <param name="sheetName">The name of the chart sheet to review.</param>
    ''' <returns>A Boolean value indicating whether there is a chart sheet with
    ''' the provided name in <paramref name="wb"/>.
    ''' </returns>
    Friend Shared Function ChartExists(ByVal wb As Excel.Workbook,
                                       ByVal sheetName As String) As Boolean
      If wb Is Nothing Then
        Return False
      Else
        For Each ch As Excel.Chart In wb.Charts
          If ch.Name = sheetName Then Return True
        Next
        Return False
      End If
    End Function
    ''' <summary>
    ''' Works with chart sheets too.
    ''' </summary>
    ''' <param name="wb">The workbook</param>
    ''' <param name="sheetName">The name of the sheet to review.</param>
    ''' <returns>A Boolean value indicating whether there is a sheet with
    ''' the provided name in <paramref name="wb"/>.
    ''' </returns>
    Friend Shared Function SheetExists(ByVal wb As Excel.Workbook,
                                       ByVal sheetName As String) As Boolean
      If wb Is Nothing Then
        Return False
      Else
        For Each ws As Excel.Worksheet In wb.Worksheets
          If ws.Name = sheetName Then Return True
        Next
        For Each ch As Excel.Chart In wb.Charts
          If ch.Name = sheetName Then Return True
        Next
        Return False
      End If
    End Function
    Friend Shared Function FindWorkbook(ByVal app As Excel.Application,
                                        ByVal name As String) As Excel.Workbook
      If app Is Nothing Then Return Nothing
      For Each wb As Excel.Workbook In app.Workbooks
        ' The first workbook whose Name matches is returned. If none matches, the result is
        ' Nothing.
        If wb.Name = name Then Return wb
      Next
      Return Nothing
    End Function
    Friend Shared Function AreWindowsResizable(ByVal app As Excel.Application) As Boolean
      If app Is Nothing Then Return False
      Dim w As Excel.Window = app.ActiveWindow
      If w Is Nothing Then Return False
      ' A maximized window or no active window counts as not resizable.
      If w.WindowState = Excel.XlWindowState.xlMaximized Then
        Return False
      Else
        Return True
      End If
    End Function
    Friend Shared Function IsFormula(ByVal value As Object) As Boolean
      Return value IsNot Nothing AndAlso TypeOf (value) Is String AndAlso
        CType(value, String).StartsWith("=", StringComparison.Ordinal)
    End Function
    ''' <summary>
    ''' <see langword="CVerr"/> may throw runtime errors.
    ''' </summary>
    ''' <remarks>
    ''' Reference from http://www.vbaexpress.com/kb/getarticle.php?kb_id=993 .
    ''' </remarks>
    Friend Shared Function CVErr(ByVal whichCVErr As CVErrEnum) As ErrorWrapper
      ' ErrorWrapper makes the value marshal as a COM error variant, which Excel shows as the
      ' matching cell error.
      Return New ErrorWrapper(whichCVErr)
    End Function
    Friend Enum CVErrEnum As Integer
      ErrDiv0 = -2146826281  ' Divide by zero error.
      ErrNA = -2146826246  ' No value is available.
      ErrName = -2146826259  ' Unrecognized name.
      ErrNull = -2146826288  ' Null intersection.
      ErrNum = -2146826252  ' Invalid number.
      ErrRef = -2146826265  ' Invalid cell reference.
      ErrValue = -2146826273  ' Invalid value.
    End Enum
    Friend Shared Property IsSendingKeys As Boolean = False
    ''' <summary>
    ''' Sets the value of <paramref name="cell"/> to the <paramref name="value"/>
    ''' provided. For strings and formulas sets the cell contents to <paramref name="value"/> using
    ''' SendKeys when the row and the column corresponding to the <paramref name="cell"/>
    ''' are not hidden.
    ''' </summary>
    ''' <param name="cell">The cell to set.</param>
    ''' <param name="value">The new cell value.</param>
    Friend Shared Sub InsertCellValue(ByVal cell As Excel.Range, ByVal value As Object)
      If cell Is Nothing Then Exit Sub

      ' Ranges with more than one cell, and cells in hidden rows or columns, take direct
      ' assignment and never reach the SendKeys path.
      If cell.Columns.Count > 1 OrElse cell.Rows.Count > 1 OrElse
        cell.Cells.Count > 1 OrElse cell.EntireRow.Hidden OrElse
        cell.EntireColumn.Hidden Then
        ' Hidden cells will not accept SendKeys, so we have to handle them
        ' differently. Otherwise the cell will contain only the last character.
        ' If a cell is selected in a hidden column, SendKeys will jump over to the next
        ' cell.
        ' Note: Probably this event was what jammed table redesigning in the add-in
        ' moving EditCell commands to the Excel.Worksheet objects. The purpose of
        ' this macro was to enable table redesign when the cells are hidden for the
        ' add-in as well. Instead of solving this issue, I decided to switch to SendKeys
        ' in all hidden cases after I verify in the macro that the data entry is allowed.
        cell.Value = value
        Exit Sub
      End If

      ' Switch to Excel. It's needed for SendKeys.
      Dim app As Excel.Application = cell.Application
      ' SendKeys goes to the foreground window, so Excel must be in front before any keys are
      ' sent.
      NativeMethods.SetForegroundWindow(CType(app.Hwnd, Global.System.IntPtr))

      ' Make sure the cell is visible and that it is actually selected.
      If CType(app.ActiveWindow.ActiveSheet,
        Excel.Worksheet).Name <> cell.Worksheet.Name Then
        cell.Worksheet.Activate()
      End If
      If app.ActiveCell.AddressLocal <> cell.AddressLocal Then
        cell.Select()
      End If

      ' Writing an equal value is skipped because SendKeys would add an entry to the undo list.
      If CellValueEquals(cell, value) Then
        ' The old content is the same as we want to insert.
        Exit Sub
      End If

      ' SendKeys triggers the MoveAfterReturn property, which may not be the same to
      ' the user.
      Dim movAfterRet As Boolean = app.MoveAfterReturn
      Try
        Dim oldValue As Object = cell.Value ' Nothing for an intended empty string.
        ' Any line break inside a cell may interfere with Microsoft Graph, so we'll
        ' use Alt+Enter instead of Enter. Any tab character inside a cell may interfere
        ' with Microsoft Graph, so we'll use the Windows clipboard to insert such
        ' text. The clipboard is used only where necessary as meddling with the
        ' clipboard is lame.
        ' Any multiline string confuses SendKeys if it has formulas inside, so we'll
        ' avoid that case as well. Formulas as SendKeys content are sent locale-
        ' specific to Excel, but the Clipboard content is expected to be in the
        ' current thread's culture, so multiline formulas and formulas with tabs
        ' may be dangerous for the formula parameters' decimal and thousand-
        ' invariance when native date formats are used.
        ' If the old contents are also a multiline string or a formula, the cell will
        ' not go into edit mode with F2, so we have to use the Delete button.
        Dim oldFormulaHasBreak As Boolean = oldValue IsNot Nothing AndAlso
          TypeOf (oldValue) Is String AndAlso
          (CType(oldValue, String).IndexOf(Chr(10)) >= 0)
        ' FormulaLocal is read only when the cell has a value, so an empty cell is never treated
        ' as a formula.
        Dim oldIsFormula As Boolean = oldValue IsNot Nothing AndAlso
          CType(cell.FormulaLocal, String).StartsWith("=", StringComparison.Ordinal)
        Dim newFormulaHasBreak As Boolean = value IsNot Nothing AndAlso
          TypeOf (value) Is String AndAlso
          (CType(value, String).IndexOf(Chr(10)) >= 0)
        Dim newEmpty As Boolean = value Is Nothing OrElse
          TypeOf (value) Is String AndAlso String.IsNullOrEmpty(CType(value, String))
        If oldFormulaHasBreak OrElse oldIsFormula Then
          ' A multiline string with Enter and an invalid formula with Delete cannot be
          ' edited like a simple string, so they have to be handled separately.
          Dim lastEvent As Boolean = app.EnableEvents
          ' Events are switched off only while the control executes. They are turned back on in
          ' Finally only if they were on before, even when Execute throws.
          If lastEvent Then app.EnableEvents = False
          Try
            app.CommandBars.FindControl(Id:=3125).Execute()
          Finally
            If lastEvent Then app.EnableEvents = lastEvent
          End Try
        ElseIf newEmpty Then
          ' Unintended empty string is the same as editable empty.
          ' If a multiline string is not pasted with Ctrl+V, then it goes
          ' into cell edit mode.
          app.CommandBars.FindControl(Id:=3125).Execute()
          ' Exit Sub inside Try still runs the Finally block, which clears IsSendingKeys.
          ' MoveAfterReturn has not been changed yet at this point.
          Exit Sub
        End If
        ' Turn MoveAfterReturn off before sending keys. The Finally block restores it only if it
        ' was on.
        Dim s As String = value.ToString()
        ' Turn MoveAfterReturn of for a second to prevent unexpected cell selection change.
        If movAfterRet Then
          app.MoveAfterReturn = False
        End If
        ' This stays True only while keys are being sent. The Finally block always resets it, also
        ' when an exception is traced and dropped.
        IsSendingKeys = True  ' Suppress handling of the SelectionChange event.
        If newFormulaHasBreak OrElse
          s.IndexOf(ControlChars.Tab) >= 0 Then
          ' Keep line breaks in the formula, unless in an underline format.
          My.Computer.Clipboard.SetText(s, TextDataFormat.UnicodeText)
          ' The text goes through the clipboard, replacing whatever the user had there. The keys
          ' are Backspace, Ctrl+V, then Enter. SendWait returns only after the keys are processed.
          SendKeys.SendWait("{BS}^(v)~")
        Else
          ' Tab characters are converted into spaces elsewhere.
          Dim s2 As String =
            PrepareForSendKeys(s).Replace(ControlChars.CrLf, "%{ENTER}") _
                                 .Replace(ControlChars.Lf, "%{ENTER}") _
                                 .Replace(ControlChars.Tab, "    ")
          ' PrepareForSendKeys must run before the line breaks become "%{ENTER}". Otherwise the
          ' "%" and the braces of that code would be escaped into literal text. CrLf is replaced
          ' before Lf so no stray CR is left, and the trailing "~" is SendKeys' Enter, which
          ' commits the entry.
          SendKeys.SendWait("{BS}" & s2 & "~")
        End If

        ' This value will be entered most likely by vba.
        Dim r As Object = cell.Value
        ' If the cell reads back as a different string, the text is assigned directly. Non-string
        ' results are left as Excel entered them.
        If r IsNot Nothing AndAlso
          TypeOf (r) Is String AndAlso
          Not String.Equals(CType(r, String), s) Then
          cell.Value = s
        End If
      Catch ex As Exception
        ' In the case of an exception, let's throw away the input. Another idea
        ' would be to clear the entry or to restore the previous entry.
        Trace.WriteLine(ex.Message)
      Finally
        If movAfterRet Then
          app.MoveAfterReturn = movAfterRet
        End If
        IsSendingKeys = False
      End Try
    End Sub
    Private Shared Function PrepareForSendKeys(ByVal text As String) As String
      ' Enclose *every occurrence* of any character with special meaning within the
      ' SendKeys format into curly braces. For a simple string only, this could be done
      ' manually.
      If String.IsNullOrEmpty(text) Then Return text
      ' First the curly braces.
      text = Replace(text, "{", Chr(1) & "{" & Chr(2))
      text = Replace(text, "}", Chr(1) & "}" & Chr(2))
      text = Replace(text, Chr(1), "{")
      text = Replace(text, Chr(2), "}")
      text = Replace(text, "+", "{+}")
      text = Replace(text, "^", "{^}")
      text = Replace(text, "%", "{%}")
      text = Replace(text, "~", "{~}")
      text = Replace(text, "(", "{(}")
      text = Replace(text, ")", "{)}")
      text = Replace(text, "[", "{[}")
      text = Replace(text, "]", "{]}")
      Return text
    End Function
    ''' <summary>
    ''' Comparison of old and new values, regardless of how the new value was
    ''' inserted into the cell as it could be either R1C1 localized or regular.
    ''' </summary>
    ''' <remarks>
    ''' Checks to avoid all re-insertion of the same values. SendKeys would disturb
    ''' the undo list. Another reinsertion method should be used instead of SendKeys
    ''' to avoid affecting the undo list. It would be a problem in the case of rounded
    ''' cell values when the cell's DisplayFormat is loaded.
    ''' </remarks>
    Private Shared Function CellValueEquals(ByVal cell As Excel.Range,
                                            ByVal value As Object) As Boolean
      ' The cell counts as equal when any one of the three views matches. The new value may be
      ' local A1, local R1C1 or a plain value.
      Return ValueEquals(cell.FormulaLocal, value) OrElse
        ValueEquals(cell.FormulaR1C1Local, value) OrElse
        ValueEquals(cell.Value, value)
    End Function
    Private Shared Function ValueEquals(ByVal a As Object, ByVal b As Object) As Boolean
      If a Is Nothing AndAlso b Is Nothing Then
        Return True
      ElseIf a Is Nothing OrElse b Is Nothing Then
        Return False
      ElseIf TypeOf (a) Is Double AndAlso TypeOf (b) Is Double Then
        Return Object.Equals(a, b)
      ElseIf TypeOf (a) Is Date AndAlso TypeOf (b) Is Date Then
        Return Object.Equals(a, b)
      ElseIf TypeOf (a) IsNot String OrElse TypeOf (b) IsNot String Then
        Return False
      ElseIf String.Equals(CType(a, String), CType(b, String), StringComparison.Ordinal) Then
        Return True
      ElseIf String.Equals(CType(a, String).Replace(ControlChars.CrLf, ControlChars.Lf),
        CType(b, String).Replace(ControlChars.CrLf, ControlChars.Lf),
        StringComparison.Ordinal) Then
        Return True
      Else
        Return False
      End If
    End Function
    ''' <summary>
    ''' Returns the list of undo items.
    ''' </summary>
    ''' <returns>The list of undo items.</returns>
    Friend Shared Function GetUndoList(ByVal app As Excel.Application) As List(Of String)
      Dim result As New List(Of String)
      Try
        Dim undoDropDown As CommandBarControl =
          app.CommandBars.Item("Standard").FindControl(Id:=128)
        If undoDropDown Is Nothing Then Return result
        ' The drop-down list is 1-based.
        For i As Object = 1 To undoDropDown.ListCount
          result.Add(undoDropDown.List(i))
        Next
      Catch ex As COMException
        ' If there is no undo item then undoDropDown is Nothing and it doesn't have
        ' any List property.
      End Try
      Return result
    End Function
#End Region
#Region "Formula helpers"
    Friend Shared Function IsPossibleFormula(ByVal value As Object) As Boolean
      Return value IsNot Nothing AndAlso TypeOf (value) Is String AndAlso
        CType(value, String).StartsWith("=", StringComparison.Ordinal)
    End Function
    Friend Shared Function IsDdeFormula(ByVal formula As String) As Boolean
      If String.IsNullOrEmpty(formula) OrElse
        Not formula.StartsWith("=", StringComparison.Ordinal) Then
        Return False
      End If
      Dim i As Integer = formula.IndexOf("|"c)
      If i < 0 Then Return False
      Dim j As Integer = formula.IndexOf("!"c)
      ' The text must have the form "=app|topic!item", with the pipe before the first "!". For
      ' example, "=Server|Topic!A1" gives i = 7 and j = 13. A "!" before the pipe makes the result
      ' False.
      Return i > 0 AndAlso j > 0 AndAlso i < j
    End Function
    ''' <summary>
    ''' Whether the provided formula looks like an array formula, but is not an
    ''' array formula paste content.
    ''' </summary>
    ''' <param name="value">The formula to check.</param>
    ''' <returns>A Boolean value.</returns>
    Friend Shared Function IsRegularFormula(ByVal value As Object) As Boolean
      If value Is Nothing OrElse Not TypeOf (value) Is String Then
        Return False
      Else
        Return IsRegularFormula(CType(value, String))
      End If
    End Function
    Friend Shared Function IsRegularFormula(ByVal formula As String) As Boolean
      If String.IsNullOrEmpty(formula) OrElse
         Not formula.StartsWith("=", StringComparison.Ordinal) Then
        Return False
      Else
        ' AndAlso binds tighter than OrElse, so the check is a "[@" reference, or else both
        ' parentheses present. "=SUM(A1)" and "=[@Col]" pass, while "=A1" does not.
        Return formula.IndexOf("[@", 0, StringComparison.Ordinal) > 0 OrElse
          formula.IndexOf("("c) > 0 AndAlso formula.IndexOf(")"c) > 0
      End If
    End Function
#End Region
  End Class
End Namespace
