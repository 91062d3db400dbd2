' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the Application object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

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

        Public Property ActiveCell As Range

        Public Property ActiveSheet As Object

        Public Property ActiveWindow As Window

        Public Property ActiveWorkbook As Workbook

        Public Property COMAddIns As Global.Microsoft.Office.Core.COMAddIns

        Public Property CommandBars As Global.Microsoft.Office.Core.CommandBars

        Public Property Cursor As XlMousePointer

        Public Property CutCopyMode As XlCutCopyMode

        Public Property DisplayAlerts As Boolean

        Public Property EnableEvents As Boolean

        Public Function Evaluate(Name As Object) As Object
            Return Nothing
        End Function

        Public Sub [Goto](Optional Reference As Object = Nothing, Optional Scroll As Object = Nothing)
        End Sub

        Public Property Hwnd As Integer

        Public Function InputBox(Prompt As String, Optional Title As Object = Nothing, Optional [Default] As Object = Nothing, Optional Left As Object = Nothing, Optional Top As Object = Nothing, Optional HelpFile As Object = Nothing, Optional HelpContextID As Object = Nothing, Optional [Type] As Object = Nothing) As Object
            Return Nothing
        End Function

        Public ReadOnly Property International(Optional Index As Object = Nothing) As Object
            Get
                Return Nothing
            End Get
        End Property

        Public Function Intersect(Arg1 As Range, Arg2 As Range, Optional Arg3 As Object = Nothing, Optional Arg4 As Object = Nothing, Optional Arg5 As Object = Nothing, Optional Arg6 As Object = Nothing, Optional Arg7 As Object = Nothing, Optional Arg8 As Object = Nothing, Optional Arg9 As Object = Nothing, Optional Arg10 As Object = Nothing, Optional Arg11 As Object = Nothing, Optional Arg12 As Object = Nothing, Optional Arg13 As Object = Nothing, Optional Arg14 As Object = Nothing, Optional Arg15 As Object = Nothing, Optional Arg16 As Object = Nothing, Optional Arg17 As Object = Nothing, Optional Arg18 As Object = Nothing, Optional Arg19 As Object = Nothing, Optional Arg20 As Object = Nothing, Optional Arg21 As Object = Nothing, Optional Arg22 As Object = Nothing, Optional Arg23 As Object = Nothing, Optional Arg24 As Object = Nothing, Optional Arg25 As Object = Nothing, Optional Arg26 As Object = Nothing, Optional Arg27 As Object = Nothing, Optional Arg28 As Object = Nothing, Optional Arg29 As Object = Nothing, Optional Arg30 As Object = Nothing) As Range
            Return Nothing
        End Function

        Public Property MoveAfterReturn As Boolean

        Public Property Path As String

        Public Property PrintCommunication As Boolean

        Public ReadOnly Property Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
            Get
                Return Nothing
            End Get
        End Property

        Public Function Run(Optional Macro As Object = Nothing, Optional Arg1 As Object = Nothing, Optional Arg2 As Object = Nothing, Optional Arg3 As Object = Nothing, Optional Arg4 As Object = Nothing, Optional Arg5 As Object = Nothing, Optional Arg6 As Object = Nothing, Optional Arg7 As Object = Nothing, Optional Arg8 As Object = Nothing, Optional Arg9 As Object = Nothing, Optional Arg10 As Object = Nothing, Optional Arg11 As Object = Nothing, Optional Arg12 As Object = Nothing, Optional Arg13 As Object = Nothing, Optional Arg14 As Object = Nothing, Optional Arg15 As Object = Nothing, Optional Arg16 As Object = Nothing, Optional Arg17 As Object = Nothing, Optional Arg18 As Object = Nothing, Optional Arg19 As Object = Nothing, Optional Arg20 As Object = Nothing, Optional Arg21 As Object = Nothing, Optional Arg22 As Object = Nothing, Optional Arg23 As Object = Nothing, Optional Arg24 As Object = Nothing, Optional Arg25 As Object = Nothing, Optional Arg26 As Object = Nothing, Optional Arg27 As Object = Nothing, Optional Arg28 As Object = Nothing, Optional Arg29 As Object = Nothing, Optional Arg30 As Object = Nothing) As Object
            Return Nothing
        End Function

        Public Property ScreenUpdating As Boolean

        Public Property Selection As Object

        Public Property Sheets As Sheets

        Public Property ShowWindowsInTaskbar As Boolean

        Public Sub Undo()
        End Sub

        Public Function Union(Arg1 As Range, Arg2 As Range, Optional Arg3 As Object = Nothing, Optional Arg4 As Object = Nothing, Optional Arg5 As Object = Nothing, Optional Arg6 As Object = Nothing, Optional Arg7 As Object = Nothing, Optional Arg8 As Object = Nothing, Optional Arg9 As Object = Nothing, Optional Arg10 As Object = Nothing, Optional Arg11 As Object = Nothing, Optional Arg12 As Object = Nothing, Optional Arg13 As Object = Nothing, Optional Arg14 As Object = Nothing, Optional Arg15 As Object = Nothing, Optional Arg16 As Object = Nothing, Optional Arg17 As Object = Nothing, Optional Arg18 As Object = Nothing, Optional Arg19 As Object = Nothing, Optional Arg20 As Object = Nothing, Optional Arg21 As Object = Nothing, Optional Arg22 As Object = Nothing, Optional Arg23 As Object = Nothing, Optional Arg24 As Object = Nothing, Optional Arg25 As Object = Nothing, Optional Arg26 As Object = Nothing, Optional Arg27 As Object = Nothing, Optional Arg28 As Object = Nothing, Optional Arg29 As Object = Nothing, Optional Arg30 As Object = Nothing) As Range
            Return Nothing
        End Function

        Public Property UsableHeight As Double

        Public Property UsableWidth As Double

        Public Property Version As String

        Public Property Windows As Windows

        Public Property Workbooks As Workbooks

        Public Property WorksheetFunction As WorksheetFunction

        Public Function Match(Arg1 As Object, Arg2 As Object, Optional Arg3 As Object = Nothing) As Object
            Return Nothing
        End Function

    End Class

End Namespace
