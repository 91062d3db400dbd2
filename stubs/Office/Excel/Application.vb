' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the Application object, with the members the add-in calls.

Imports System.Globalization
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>The Excel application: its workbooks, the active workbook, sheet, window and selection,
    ''' and the events, raised only while EnableEvents is True. A host program or test creates it with
    ''' New Application().</summary>
    Public Class Application

        Public Event SheetChange As AppEvents_SheetChangeEventHandler
        Public Event SheetSelectionChange As AppEvents_SheetSelectionChangeEventHandler
        Public Event SheetActivate As AppEvents_SheetActivateEventHandler
        Public Event SheetDeactivate As AppEvents_SheetDeactivateEventHandler
        Public Event SheetBeforeDoubleClick As AppEvents_SheetBeforeDoubleClickEventHandler
        Public Event SheetBeforeRightClick As AppEvents_SheetBeforeRightClickEventHandler
        Public Event SheetPivotTableUpdate As AppEvents_SheetPivotTableUpdateEventHandler
        Public Event NewWorkbook As AppEvents_NewWorkbookEventHandler
        Public Event WorkbookOpen As AppEvents_WorkbookOpenEventHandler
        Public Event WorkbookActivate As AppEvents_WorkbookActivateEventHandler
        Public Event WorkbookDeactivate As AppEvents_WorkbookDeactivateEventHandler
        Public Event WorkbookBeforeClose As AppEvents_WorkbookBeforeCloseEventHandler
        Public Event WorkbookBeforeSave As AppEvents_WorkbookBeforeSaveEventHandler
        Public Event WorkbookAfterSave As AppEvents_WorkbookAfterSaveEventHandler
        Public Event WorkbookNewSheet As AppEvents_WorkbookNewSheetEventHandler
        Public Event WindowActivate As AppEvents_WindowActivateEventHandler
        Public Event WindowDeactivate As AppEvents_WindowDeactivateEventHandler
        Public Event WindowResize As AppEvents_WindowResizeEventHandler
        Public Event WorkbookPivotTableOpenConnection As AppEvents_WorkbookPivotTableOpenConnectionEventHandler
        Public Event WorkbookPivotTableCloseConnection As AppEvents_WorkbookPivotTableCloseConnectionEventHandler

        Friend _ActiveWorkbook As Workbook
        Friend ReadOnly _Find As New FindSettings
        Friend _Clipboard As Range
        ''' <summary>The user's undo steps, oldest first, with what undoes each.</summary>
        Friend ReadOnly UndoSteps As New List(Of KeyValuePair(Of String, Action))

        Public Sub New()
            Workbooks = New Workbooks With {._Application = Me}
            WorksheetFunction = New WorksheetFunction With {._Application = Me}
            COMAddIns = New COMAddIns
            CommandBars = New CommandBars
            Dim undo As CommandBarControl = CommandBars("Standard").Controls.Add(Id:=128)
            undo.Caption = "&Undo"
            undo._List = Function() UndoSteps.Select(Function(s) s.Key).Reverse().ToList()
            undo._Action = AddressOf Me.Undo
            CommandBars("Worksheet Menu Bar").Controls.Add(Id:=18).Caption = "&Duplicate"
            CommandBars("Cell").Controls.Add(Id:=3125)._Action = Sub() CType(Selection, Range)?.ClearContents()
            CommandBars("Worksheet Menu Bar").Controls.Add(Id:=873)._Action = Sub() CType(Selection, Range)?.ClearContents()
            ' Refresh of the pivot table at the active cell: its cache reads its source again and it is laid out again.
            Dim pivotRefresh As CommandBarControl = CommandBars("PivotTable Context Menu").Controls.Add(Id:=459)
            pivotRefresh.Caption = "&Refresh"
            pivotRefresh._Action = Sub() PivotTableAt(ActiveCell).RefreshTable()
            ' The table context menu: copy, paste, refresh of the table's query, and insert or delete the active cell's table row.
            Dim tableMenu As CommandBarControls = CommandBars("List Range Popup").Controls
            Dim copy As CommandBarControl = tableMenu.Add(Id:=19)
            copy.Caption = "&Copy"
            copy._Action = Sub() CType(Selection, Range).Copy()
            Dim paste As CommandBarControl = tableMenu.Add(Id:=22)
            paste.Caption = "&Paste"
            paste._Action = Sub()
                                ' Out of copy mode, the text another program put on the clipboard is pasted.
                                If CutCopyMode = 0 Then TypeValue(ActiveCell, Global.System.Windows.Forms.Clipboard.GetText()) Else ActiveCell.PasteSpecial()
                            End Sub
            Dim refresh As CommandBarControl = tableMenu.Add(Id:=459)
            refresh.Caption = "&Refresh"
            refresh._Action = Sub() ActiveCell.ListObject.QueryTable.Refresh(False)
            Dim insert As CommandBarPopup = CType(tableMenu.Add(MsoControlType.msoControlPopup), CommandBarPopup)
            insert.Caption = "&Insert"
            Dim rowAbove As CommandBarControl = insert.Controls.Add()
            rowAbove.Caption = "Table Rows &Above"
            rowAbove._Action = Sub() EditTableRow(True)
            Dim delete As CommandBarPopup = CType(tableMenu.Add(MsoControlType.msoControlPopup), CommandBarPopup)
            delete.Caption = "&Delete"
            Dim tableRow As CommandBarControl = delete.Controls.Add()
            tableRow.Caption = "Table &Rows"
            tableRow._Action = Sub() EditTableRow(False)
        End Sub

        ''' <summary>Inserts a table row above the active cell's row (raising SheetChange for it), or deletes
        ''' that row, keeping an undo step.</summary>
        Private Sub EditTableRow(insert As Boolean)
            Dim table As ListObject = ActiveCell.ListObject
            Dim index As Integer = ActiveCell.Row - table.Range.Row
            If insert Then
                UndoSteps.Add(New KeyValuePair(Of String, Action)("Insert Table Rows", Sub() table.ListRows(index).Delete()))
                Dim added As Range = table.ListRows.Add(index).Range
                added._Sheet.Changed(added)
            Else
                Dim values As Object = table.ListRows(index).Range.Formula
                UndoSteps.Add(New KeyValuePair(Of String, Action)("Delete Table Rows", Sub() table.ListRows.Add(index).Range.Formula = values))
                table.ListRows(index).Delete()
            End If
        End Sub

#Region "State"
        ''' <summary>
        ''' A fixed value in this stub; Excel reports the version that is installed.
        ''' </summary>
        Public Property Version As String = "16.0"

        Public Property EnableEvents As Boolean = True

        Public Property ScreenUpdating As Boolean = True

        Public Property DisplayAlerts As Boolean = True

        Public Property PrintCommunication As Boolean = True

        Public Property MoveAfterReturn As Boolean = True

        Public Property ShowWindowsInTaskbar As Boolean = True

        Public Property Cursor As XlMousePointer = XlMousePointer.xlDefault

        Public Property CutCopyMode As XlCutCopyMode

        Private _Window As ApplicationWindow

        Shared Sub New()
            ApplicationWindow.MapSendKeys()
        End Sub

        ''' <summary>Excel's main window, shown when first asked for: it takes the keys sent to Excel into the active cell.</summary>
        Public ReadOnly Property Hwnd As Integer
            Get
                ' In this stub a form is created and shown on first use to supply the handle,
                ' whereas Excel returns the handle of its existing main window.
                If _Window Is Nothing OrElse _Window.IsDisposed Then
                    _Window = New ApplicationWindow(Me)
                    _Window.Show()
                End If
                Return _Window.Handle.ToInt32()
            End Get
        End Property

        ''' <summary>
        ''' The program's own base folder in this stub; Excel returns the folder it is installed in.
        ''' </summary>
        Public Property Path As String = AppDomain.CurrentDomain.BaseDirectory

        ''' <summary>
        ''' UsableHeight and UsableWidth are fixed sizes in this stub; Excel reports the space its
        ''' window leaves for workbook windows.
        ''' </summary>
        Public Property UsableHeight As Double = 600

        Public Property UsableWidth As Double = 1000

        Public Property COMAddIns As COMAddIns

        Public Property CommandBars As CommandBars

        Public Property Workbooks As Workbooks

        Public Property WorksheetFunction As WorksheetFunction

        ''' <summary>What Run calls, by macro name.</summary>
        Public ReadOnly Property Macros As New Dictionary(Of String, Func(Of Object(), Object))(StringComparer.OrdinalIgnoreCase)

        Public ReadOnly Property International(Optional Index As Object = Nothing) As Object
            Get
                Dim culture As CultureInfo = CultureInfo.CurrentCulture
                ' Only the indexes listed answer here, taken from the current culture; any other
                ' index, or a missing one, gives Nothing, while Excel answers each
                ' xlApplicationInternational value.
                Select Case CInt(Index)
                    Case 3 : Return culture.NumberFormat.NumberDecimalSeparator
                    Case 4 : Return culture.NumberFormat.NumberGroupSeparator
                    Case 5 : Return culture.TextInfo.ListSeparator
                    Case 14 : Return If(culture.NumberFormat.NumberDecimalSeparator = ",", ".", ",")
                    Case 15 : Return ";"
                End Select
                Return Nothing
            End Get
        End Property
#End Region

#Region "Active objects"
        Public Property ActiveWorkbook As Workbook
            Get
                Return _ActiveWorkbook
            End Get
            Set(value As Workbook)
                value.Activate()
            End Set
        End Property

        Public Property ActiveWindow As Window
            Get
                If _ActiveWorkbook Is Nothing Then Return Nothing
                ' Always the active workbook's first window in this stub, whereas Excel returns
                ' whichever window is active.
                Return CType(_ActiveWorkbook._Windows.Items(0), Window)
            End Get
            Set(value As Window)
                value.Activate()
            End Set
        End Property

        Public Property ActiveSheet As Object
            Get
                Return _ActiveWorkbook?._ActiveSheet
            End Get
            Set(value As Object)
                CType(value, Worksheet).Activate()
            End Set
        End Property

        Public Property ActiveCell As Range
            Get
                Return ActiveWindow?.ActiveCell
            End Get
            Set(value As Range)
                value.Activate()
            End Set
        End Property

        Public Property Selection As Object
            Get
                Return ActiveWindow?.Selection
            End Get
            Set(value As Object)
                CType(value, Range).Select()
            End Set
        End Property

        Public Property Sheets As Sheets
            Get
                Return _ActiveWorkbook?.Sheets
            End Get
            Set(value As Sheets)
            End Set
        End Property

        Public Property Windows As Windows
            Get
                Dim result As New Windows
                For Each wb As Workbook In Workbooks
                    result.Items.AddRange(wb._Windows.Items)
                Next
                Return result
            End Get
            Set(value As Windows)
            End Set
        End Property

        ''' <summary>Activates the reference's sheet and selects it.</summary>
        Public Sub [Goto](Optional Reference As Object = Nothing, Optional Scroll As Object = Nothing)
            ' Scroll is ignored here; in Excel, True scrolls the window so the target is at its
            ' upper left.
            Dim target As Range = If(TypeOf Reference Is Range, CType(Reference, Range), Range(Reference))
            target.Worksheet.Activate()
            target.Select()
        End Sub
#End Region

#Region "Ranges"
        ''' <summary>An address or name on the active sheet ("Sheet!A1" on another one), or the box of two cells.</summary>
        Public ReadOnly Property Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
            Get
                Dim sheet As Worksheet = TryCast(ActiveSheet, Worksheet)
                If sheet Is Nothing AndAlso TypeOf Cell1 Is Range Then sheet = CType(Cell1, Range)._Sheet
                If sheet Is Nothing Then Throw Fail("Method 'Range' of object '_Global' failed")
                Return sheet.Range(Cell1, Cell2)
            End Get
        End Property

        ''' <summary>The cells all ranges share, or Nothing.</summary>
        Public Function Intersect(Arg1 As Range, Arg2 As Range, Optional Arg3 As Object = Nothing, Optional Arg4 As Object = Nothing, Optional Arg5 As Object = Nothing, Optional Arg6 As Object = Nothing, Optional Arg7 As Object = Nothing, Optional Arg8 As Object = Nothing, Optional Arg9 As Object = Nothing, Optional Arg10 As Object = Nothing, Optional Arg11 As Object = Nothing, Optional Arg12 As Object = Nothing, Optional Arg13 As Object = Nothing, Optional Arg14 As Object = Nothing, Optional Arg15 As Object = Nothing, Optional Arg16 As Object = Nothing, Optional Arg17 As Object = Nothing, Optional Arg18 As Object = Nothing, Optional Arg19 As Object = Nothing, Optional Arg20 As Object = Nothing, Optional Arg21 As Object = Nothing, Optional Arg22 As Object = Nothing, Optional Arg23 As Object = Nothing, Optional Arg24 As Object = Nothing, Optional Arg25 As Object = Nothing, Optional Arg26 As Object = Nothing, Optional Arg27 As Object = Nothing, Optional Arg28 As Object = Nothing, Optional Arg29 As Object = Nothing, Optional Arg30 As Object = Nothing) As Range
            Dim ranges As List(Of Range) = RangeArguments(Arg1, Arg2, Arg3, Arg4, Arg5, Arg6, Arg7, Arg8, Arg9, Arg10, Arg11, Arg12, Arg13, Arg14, Arg15, Arg16, Arg17, Arg18, Arg19, Arg20, Arg21, Arg22, Arg23, Arg24, Arg25, Arg26, Arg27, Arg28, Arg29, Arg30)
            Dim areas As List(Of Area) = ranges(0)._Areas
            For Each other As Range In ranges.Skip(1)
                Dim result As New List(Of Area)
                For Each a As Area In areas
                    For Each b As Area In other._Areas
                        If a.Intersects(b) Then result.Add(a.Intersection(b))
                    Next
                Next
                areas = result
            Next
            If areas.Count = 0 Then Return Nothing
            Return New Range(ranges(0)._Sheet, areas)
        End Function

        ''' <summary>The areas of all ranges together.</summary>
        Public Function Union(Arg1 As Range, Arg2 As Range, Optional Arg3 As Object = Nothing, Optional Arg4 As Object = Nothing, Optional Arg5 As Object = Nothing, Optional Arg6 As Object = Nothing, Optional Arg7 As Object = Nothing, Optional Arg8 As Object = Nothing, Optional Arg9 As Object = Nothing, Optional Arg10 As Object = Nothing, Optional Arg11 As Object = Nothing, Optional Arg12 As Object = Nothing, Optional Arg13 As Object = Nothing, Optional Arg14 As Object = Nothing, Optional Arg15 As Object = Nothing, Optional Arg16 As Object = Nothing, Optional Arg17 As Object = Nothing, Optional Arg18 As Object = Nothing, Optional Arg19 As Object = Nothing, Optional Arg20 As Object = Nothing, Optional Arg21 As Object = Nothing, Optional Arg22 As Object = Nothing, Optional Arg23 As Object = Nothing, Optional Arg24 As Object = Nothing, Optional Arg25 As Object = Nothing, Optional Arg26 As Object = Nothing, Optional Arg27 As Object = Nothing, Optional Arg28 As Object = Nothing, Optional Arg29 As Object = Nothing, Optional Arg30 As Object = Nothing) As Range
            Dim ranges As List(Of Range) = RangeArguments(Arg1, Arg2, Arg3, Arg4, Arg5, Arg6, Arg7, Arg8, Arg9, Arg10, Arg11, Arg12, Arg13, Arg14, Arg15, Arg16, Arg17, Arg18, Arg19, Arg20, Arg21, Arg22, Arg23, Arg24, Arg25, Arg26, Arg27, Arg28, Arg29, Arg30)
            Return New Range(ranges(0)._Sheet, ranges.SelectMany(Function(r) r._Areas))
        End Function

        ''' <summary>The given ranges, which must lie on one sheet.</summary>
        Private Shared Function RangeArguments(ParamArray args As Object()) As List(Of Range)
            Dim result As List(Of Range) = args.Where(Function(a) Not IsMissing(a)).Cast(Of Range).ToList()
            If result.Any(Function(r) r._Sheet IsNot result(0)._Sheet) Then Throw Fail("Method of object '_Global' failed")
            Return result
        End Function

        ''' <summary>A reference or name as a Range, a literal, or a cell's value for "=A1".</summary>
        Public Function Evaluate(Name As Object) As Object
            Dim sheet As Worksheet = TryCast(ActiveSheet, Worksheet)
            If sheet Is Nothing Then Return New Global.System.Runtime.InteropServices.ErrorWrapper(-2146826259).ErrorCode
            Dim target As Range = sheet.Resolve(CStr(Name).TrimStart("="c))
            If target IsNot Nothing AndAlso Not CStr(Name).StartsWith("=", StringComparison.Ordinal) Then Return target
            Return Xl.Evaluate(CStr(Name), sheet, 0)
        End Function

        ''' <summary>The position of a value in a range (exact match), or the #N/A code when missing, as
        ''' MATCH returns through COM.</summary>
        Public Function Match(Arg1 As Object, Arg2 As Object, Optional Arg3 As Object = Nothing) As Object
            Dim target As Range = CType(Arg2, Range)
            Dim a As Area = target.First
            ' Arg3 is ignored and only an exact text match is found, with no wildcards, unlike
            ' Excel's MATCH, which defaults to match type 1 and treats * and ? as wildcards when
            ' the type is 0.
            Dim what As String = CStr(Arg1).Replace("~*", ChrW(1)).Replace("~?", ChrW(2)).Replace("~~", "~")
            For Each key As Long In target._Sheet.KeysIn(a, True)
                Dim r As Integer = CInt(key \ KeyBase), c As Integer = CInt(key Mod KeyBase)
                Dim text As String = FormatText(target._Sheet.CellValue(r, c, 0), "General")
                If String.Equals(text, what.Replace(ChrW(1), "*").Replace(ChrW(2), "?"), StringComparison.CurrentCultureIgnoreCase) Then
                    Return If(a.Columns = 1, r - a.R1 + 1, c - a.C1 + 1)
                End If
            Next
            Return -2146826246
        End Function
#End Region

#Region "Dialogs, macros and undo"
        ''' <summary>What the user answers the next InputBox: the text typed, for Type 8 a range address.</summary>
        Public Property InputBoxAnswer As String

        ''' <summary>Returns InputBoxAnswer once (a Range for Type 8); without one, False, as Cancel does.</summary>
        Public Function InputBox(Prompt As String, Optional Title As Object = Nothing, Optional [Default] As Object = Nothing, Optional Left As Object = Nothing, Optional Top As Object = Nothing, Optional HelpFile As Object = Nothing, Optional HelpContextID As Object = Nothing, Optional [Type] As Object = Nothing) As Object
            ' No dialog appears in this stub: the preset answer is taken and cleared, and a Type
            ' other than 8 still returns text, while Excel waits for the user and returns a number
            ' for Type 1.
            Dim answer As String = InputBoxAnswer
            InputBoxAnswer = Nothing
            If answer Is Nothing Then Return False
            If Not IsMissing([Type]) AndAlso CInt([Type]) = 8 Then Return Range(answer)
            Return answer
        End Function

        Public Function Run(Optional Macro As Object = Nothing, Optional Arg1 As Object = Nothing, Optional Arg2 As Object = Nothing, Optional Arg3 As Object = Nothing, Optional Arg4 As Object = Nothing, Optional Arg5 As Object = Nothing, Optional Arg6 As Object = Nothing, Optional Arg7 As Object = Nothing, Optional Arg8 As Object = Nothing, Optional Arg9 As Object = Nothing, Optional Arg10 As Object = Nothing, Optional Arg11 As Object = Nothing, Optional Arg12 As Object = Nothing, Optional Arg13 As Object = Nothing, Optional Arg14 As Object = Nothing, Optional Arg15 As Object = Nothing, Optional Arg16 As Object = Nothing, Optional Arg17 As Object = Nothing, Optional Arg18 As Object = Nothing, Optional Arg19 As Object = Nothing, Optional Arg20 As Object = Nothing, Optional Arg21 As Object = Nothing, Optional Arg22 As Object = Nothing, Optional Arg23 As Object = Nothing, Optional Arg24 As Object = Nothing, Optional Arg25 As Object = Nothing, Optional Arg26 As Object = Nothing, Optional Arg27 As Object = Nothing, Optional Arg28 As Object = Nothing, Optional Arg29 As Object = Nothing, Optional Arg30 As Object = Nothing) As Object
            ' Only delegates registered in Macros run here, found by the name after the last '!'
            ' with any workbook part dropped; Excel runs the macro of the named or open workbook.
            Dim name As String = CStr(Macro)
            If name.Contains("!") Then name = name.Substring(name.LastIndexOf("!"c) + 1)
            Dim body As Func(Of Object(), Object) = Nothing
            If Not Macros.TryGetValue(name, body) Then Throw Fail("Cannot run the macro '" & CStr(Macro) & "'.")
            Dim args As Object() = {Arg1, Arg2, Arg3, Arg4, Arg5, Arg6, Arg7, Arg8, Arg9, Arg10, Arg11, Arg12, Arg13, Arg14, Arg15, Arg16, Arg17, Arg18, Arg19, Arg20, Arg21, Arg22, Arg23, Arg24, Arg25, Arg26, Arg27, Arg28, Arg29, Arg30}
            Return body(args.Where(Function(a) Not IsMissing(a)).ToArray())
        End Function

        ''' <summary>What a user's typing does: keeps an undo step (listed already when SheetChange comes),
        ''' takes a value typed just below or right of a table into the table (AutoExpand), writes the
        ''' cell as a formula and raises SheetChange.</summary>
        Public Sub TypeValue(Target As Range, Value As Object)
            Dim before As Object = Target.Formula
            UndoSteps.Add(New KeyValuePair(Of String, Action)("Typing '" & CStr(Value) & "' in " & Target.Address(False, False), Sub() Target.Formula = before))
            If CStr(Value) <> "" Then
                For Each table As ListObject In Target._Sheet.ListObjects
                    Dim a As Area = table._Area
                    If Target.Row = a.R2 + 1 AndAlso Target.Column >= a.C1 AndAlso Target.Column <= a.C2 Then table.Resize(table.Range.Resize(a.Rows + 1))
                    If Target.Column = a.C2 + 1 AndAlso Target.Row >= a.R1 AndAlso Target.Row <= a.R2 Then table.Resize(table.Range.Resize(, a.Columns + 1))
                Next
            End If
            Target.Formula = Value
        End Sub

        ''' <summary>Undoes the user's last step.</summary>
        Public Sub Undo()
            ' Only steps listed in UndoSteps are undone here, whereas Excel undoes the user's last
            ' action of any kind.
            If UndoSteps.Count = 0 Then Return
            Dim last As KeyValuePair(Of String, Action) = UndoSteps(UndoSteps.Count - 1)
            UndoSteps.RemoveAt(UndoSteps.Count - 1)
            last.Value.Invoke()
        End Sub
#End Region

#Region "Events"
        ''' <summary>Raises SheetBeforeDoubleClick as a double-click on Target does; returns Cancel.</summary>
        Public Function RaiseSheetBeforeDoubleClick(Sh As Object, Target As Range) As Boolean
            Dim cancel As Boolean = False
            If EnableEvents Then RaiseEvent SheetBeforeDoubleClick(Sh, Target, cancel)
            Return cancel
        End Function

        ''' <summary>Raises SheetBeforeRightClick as a right-click on Target does; returns Cancel.</summary>
        Public Function RaiseSheetBeforeRightClick(Sh As Object, Target As Range) As Boolean
            Dim cancel As Boolean = False
            ' Excel cannot refresh a pivot table whose cache holds a recordset, or a table without a query: their menu's Refresh is disabled.
            Dim pivot As PivotTable = PivotTableAt(Target)
            CommandBars("PivotTable Context Menu").FindControl(Id:=459).Enabled = pivot Is Nothing OrElse pivot.PivotCache().Recordset Is Nothing
            CommandBars("List Range Popup").FindControl(Id:=459).Enabled = Target.ListObject?.QueryTable IsNot Nothing
            If EnableEvents Then RaiseEvent SheetBeforeRightClick(Sh, Target, cancel)
            Return cancel
        End Function

        ''' <summary>The pivot table whose cells Target meets, or Nothing.</summary>
        Private Function PivotTableAt(target As Range) As PivotTable
            Return target._Sheet._PivotTables.Items.Cast(Of PivotTable).FirstOrDefault(Function(pt) Intersect(target, pt.TableRange2) IsNot Nothing)
        End Function

        ''' <summary>Raises SheetPivotTableUpdate as a pivot table refresh does.</summary>
        Public Sub RaiseSheetPivotTableUpdate(Sh As Object, Target As PivotTable)
            If EnableEvents Then RaiseEvent SheetPivotTableUpdate(Sh, Target)
        End Sub

        Friend Sub OnSheetChange(sh As Object, target As Range)
            If EnableEvents Then RaiseEvent SheetChange(sh, target)
        End Sub

        Friend Sub OnSheetSelectionChange(sh As Object, target As Range)
            If EnableEvents Then RaiseEvent SheetSelectionChange(sh, target)
        End Sub

        Friend Sub OnSheetActivate(sh As Object)
            If EnableEvents Then RaiseEvent SheetActivate(sh)
        End Sub

        Friend Sub OnSheetDeactivate(sh As Object)
            If EnableEvents Then RaiseEvent SheetDeactivate(sh)
        End Sub

        Friend Sub OnWorkbookNewSheet(wb As Workbook, sh As Object)
            If EnableEvents Then RaiseEvent WorkbookNewSheet(wb, sh)
        End Sub

        Friend Sub OnNewWorkbook(wb As Workbook)
            If EnableEvents Then RaiseEvent NewWorkbook(wb)
        End Sub

        Friend Function OnWorkbookBeforeClose(wb As Workbook) As Boolean
            Dim cancel As Boolean = False
            If EnableEvents Then RaiseEvent WorkbookBeforeClose(wb, cancel)
            Return cancel
        End Function

        Friend Function OnWorkbookBeforeSave(wb As Workbook) As Boolean
            Dim cancel As Boolean = False
            ' SaveAsUI is always False here, even for a workbook that Excel would show the Save As
            ' dialog for.
            If EnableEvents Then RaiseEvent WorkbookBeforeSave(wb, False, cancel)
            Return cancel
        End Function

        Friend Sub OnWorkbookAfterSave(wb As Workbook)
            If EnableEvents Then RaiseEvent WorkbookAfterSave(wb, True)
        End Sub

        Friend Sub OnWindowResize(wn As Window)
            If EnableEvents Then RaiseEvent WindowResize(wn._Workbook, wn)
        End Sub

        ''' <summary>Switches the active workbook: WindowDeactivate and WorkbookDeactivate of the old one,
        ''' WorkbookOpen for an opened one, then WorkbookActivate and WindowActivate.</summary>
        Friend Sub ActivateWorkbook(wb As Workbook, Optional opened As Boolean = False)
            Dim old As Workbook = _ActiveWorkbook
            If old Is wb Then Return
            If old IsNot Nothing AndAlso EnableEvents Then
                RaiseEvent WindowDeactivate(old, CType(old._Windows.Items(0), Window))
                RaiseEvent WorkbookDeactivate(old)
            End If
            _ActiveWorkbook = wb
            If wb Is Nothing OrElse Not EnableEvents Then Return
            If opened Then RaiseEvent WorkbookOpen(wb)
            RaiseEvent WorkbookActivate(wb)
            RaiseEvent WindowActivate(wb, CType(wb._Windows.Items(0), Window))
        End Sub

        Friend Sub CloseWorkbook(wb As Workbook)
            Workbooks.Items.Remove(wb)
            If _Clipboard IsNot Nothing AndAlso _Clipboard._Sheet._Workbook Is wb Then _Clipboard = Nothing
            If _ActiveWorkbook Is wb Then ActivateWorkbook(CType(Workbooks.Items.LastOrDefault(), Workbook))
        End Sub
#End Region

    End Class

End Namespace
