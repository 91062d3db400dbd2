Imports Galtario.WinAPI

Namespace Galtario.ExcelEvents
''' <summary>
''' Provides events when the user resizes or moves the Excel Application or Workbook windows
''' </summary>
''' <remarks></remarks>
Friend NotInheritable Class ExcelHook

    ''' <summary>
    ''' Private constructor: all members are Shared and the class is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

#Region "Debug Switch"
    Private Shared WithEvents DebugEvents As New BooleanSwitch("DebugExcelHooks", "Debug ExcelHooks")

    Private Shared WithEvents DebugCBTHooks As New BooleanSwitch("DebugCBTHooks", "Debug CBT Hooks")

#End Region

#Region "Windows System Hooks"


    ''' <summary>
    ''' AppWindowMoveSize Event Declaration
    ''' </summary>
    ''' <remarks>This event occurs during the move/resize of the EXCEL.EXE Application main Window, but
    ''' if the application is an MDI app and a Child window is maximised, the Workbook child window
    ''' can also trigger an event here instead of the Child Window event described below.
    ''' When this happens the "window receiving this event will have caption
    ''' "Book1 - Excel" or similar and window class XLMAIN.
    ''' Child window move/resize events can only be seen through the WorkbookWindowMoveSize event
    ''' handler below when the main window is not maximised or the child window is de-maximised.
    ''' </remarks>
    Friend Shared Event AppWindowMoveSize As EventHandler(Of ExcelHookWindowResizeEventArgs)
    ''' <summary>
    ''' WorkbookWindowMoveSize Event Declaration
    ''' </summary>
    ''' <remarks>This event only occurs during the move/resize of SDI workbook child windows
    ''' in Excel (each child window acts as a parent of windows used within its document).
    ''' These child windows have their "class" defined as EXCEL7 while the parent app windows
    ''' in xlmain.
    ''' Please note that Windows sends "This window has been moved/resized" notifications
    ''' and most of them are unnecessary. This is due to Excel's internal workings and should be expected.
    ''' </remarks>
    Friend Shared Event WorkbookWindowMoveSize As EventHandler(Of ExcelHookWindowResizeEventArgs)
    ''' <summary>
    ''' AppForegroundIdle Event Declaration
    ''' </summary>
    ''' <remarks>This event handler executes when the Application becomes idle and
    ''' is in the Foreground.
    ''' It executes after any Hook events related to Window Resize are concluded or have completed.</remarks>
    Friend Shared Event AppForegroundIdle As EventHandler(Of ExcelHookEventArgs)
    ''' <summary>
    ''' Returns True if any of the ExcelHooks are installed.
    ''' </summary>
    ''' <value>Returns <c>True</c> if the hooks are in place; otherwise, <c>False</c>.</value>
    Friend Shared ReadOnly Property HookInstalled() As Boolean
        Get
            ' True if either hook is installed, including when only one of the two was set up.
            Return Not CbtHookId.Equals(0) OrElse Not IdleHookId.Equals(0)
        End Get
    End Property
    ''' <summary>
    ''' Stores the Windows API handle for the CBT Event Hook
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared CbtHookId As Integer = 0
    ''' <summary>
    ''' Stores function pointer for the CBT Event Hook
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared CbtHookProc As NativeMethods.HookCallBack
    ''' <summary>
    ''' Stores the Windows API handle for the Foreground Idle Event Hook
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared IdleHookId As Integer = 0
    ''' <summary>
    ''' Stores the function pointer for the Foreground Idle Event Hook
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared IdleHookProc As NativeMethods.HookCallBack

    ''' <summary>
    ''' Installs the CBT and Foreground Idle ExcelHooks
    ''' </summary>
    ''' <remarks></remarks>
    Friend Shared Sub SetupHook()
        ' Guarded so calling SetupHook again does not install a second CBT hook over the first.
        If CbtHookId.Equals(0) Then
            ' The delegate is kept in a shared field so the native hook keeps a live callback; a
            ' delegate held only by a local could be garbage collected while Windows still calls
            ' it.
            CbtHookProc = New NativeMethods.HookCallBack(AddressOf CBTProcHook)
            ' A zero module handle plus the current thread id makes this a thread-local hook, so
            ' it only sees windows on the thread that calls SetupHook.
            CbtHookId = NativeMethods.SetWindowsHookEx(HookType.WH_CBT, CbtHookProc, _
                            IntPtr.Zero, CType(NativeMethods.GetCurrentThreadId(), IntPtr))
            ' Check for Hook Failure
            CbtHookId.Equals(0)
        End If
        ' Same guard for the idle hook; each hook is installed separately, so one can exist
        ' without the other.
        If IdleHookId.Equals(0) Then
            IdleHookProc = New NativeMethods.HookCallBack(AddressOf ForegroundIdleProcHook)
            IdleHookId = NativeMethods.SetWindowsHookEx(HookType.WH_FOREGROUNDIDLE, IdleHookProc, _
                            IntPtr.Zero, CType(NativeMethods.GetCurrentThreadId(), IntPtr))
            ' Check for Hook Failure
            IdleHookId.Equals(0)
        End If
    End Sub
    ''' <summary>
    ''' Removes the CBT and Foreground Idle ExcelHooks
    ''' </summary>
    ''' <remarks></remarks>
    Friend Shared Sub RemoveHook()
        If Not CbtHookId.Equals(0) Then
            Dim rtnValue As Boolean = NativeMethods.UnhookWindowsHookEx(CbtHookId)
            ' Check Unhook failure
            rtnValue.Equals(False)
            ' Resetting to 0 lets HookInstalled report False and lets SetupHook install the hook
            ' again.
            CbtHookId = 0
        End If
        If Not IdleHookId.Equals(0) Then
            NativeMethods.UnhookWindowsHookEx(IdleHookId).Equals(False)
            ' Reset for the same reason as the CBT handle above.
            IdleHookId = 0
        End If
    End Sub

    ''' <summary>
    ''' Subscribe or unsubscribe to or from the Foreground Idle ExcelHook by Class Name
    ''' </summary>
    ''' <value>Boolean, True - subscribe the Class To the Foreground Idle processing, 
    ''' False, remove the Class from the Foreground Idle Checking List.</value>
    Friend Shared WriteOnly Property IdleSubcription(ByVal name As String) As Boolean
        Set(ByVal value As Boolean)
            If value Then
                ' The set holds distinct names, so adding a name twice has no effect and a single
                ' unsubscribe removes it.
                IdleSubcribers.Add(name)
            Else
                ' Removing a name that is not present does nothing.
                IdleSubcribers.Remove(name)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Foreground Idle Class List
    ''' </summary>
    Private Shared Property IdleSubcribers() As New HashSet(Of String)

#Region "CBT Hook Parameters and Hook Code"
    ''' <summary>
    ''' Hash of the Application Window Handles process by CBTProc hook
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared Property AppWindowMoveSizeSet() As New HashSet(Of IntPtr)
    ''' <summary>
    ''' Hash of the SDI Window Handles processed by the CBTProc hook
    ''' </summary>
    ''' <remarks></remarks>
    Friend Shared Property WorkbookWindowMoveSizeSet() As New HashSet(Of IntPtr)
    ''' <summary>
    ''' Applcation Window Resize Requests Outstanding
    ''' </summary>
    ''' <value>Boolean, True - Window Move/Resize Hook events Outstanding, False - no outstanding events</value>
    ''' <remarks>Used to signal to other lower priority processes that the Window is active
    ''' Lower priority tasks can use this to limit their actions
    ''' </remarks>
    Friend Shared ReadOnly Property AppWindowResizing() As Boolean
        Get
            ' True while any main window move/size is still waiting for an idle pass to raise its
            ' event.
            Return AppWindowMoveSizeSet.Count > 0
        End Get
    End Property
    ''' <summary>
    ''' Clears the WorkbookWindowMoveSizeSet Hashset
    ''' </summary>
    ''' <remarks></remarks>
    Friend Shared Sub WorkbookWindowMoveSizeClear()
        ' Drops pending workbook handles so no WorkbookWindowMoveSize event is raised for them.
        WorkbookWindowMoveSizeSet.Clear()
    End Sub

    ''' <summary>
    ''' CBT Hook to intercept MoveSize/MinMax messages sent to Windows, filtered to Excel app and SDI window classes
    ''' </summary>
    ''' <param name="code">HCBT_ code for CBT action</param>
    ''' <param name="wParam">Window Handle</param>
    ''' <param name="lParam">HCBT_MOVESIZE - lParam points to RECT structure containing Window's coordinates on the screen</param>
    ''' <returns>Windows API - Pass to CallNextHookEx</returns>
    ''' <remarks>The code is kept to an absolute minimum as this is because other normal system process may
    ''' be blocked while this function is executing - Microsoft recommends keeping code within Hook routines
    ''' as brief as possible</remarks>
    <System.Diagnostics.DebuggerStepThrough()>
    Private Shared Function CBTProcHook(ByVal code As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Integer
        ' A negative code must be passed straight on and not processed.
        If code < 0 Then
            Return NativeMethods.CallNextHookEx(CbtHookId, code, wParam, lParam)
        End If
        Select Case code
            Case 0 ' HCBT_MOVESIZE
                ' Get the class name for the given window handle
                ' If it is the app window then add to AppWindowMoveSizeSet,
                ' Other "SDI" Workbook windows are added to WorkbookWindowMoveSizeSet
                Dim wndClass As String = NativeMethods.GetClassName(wParam)
                ' The set holds each handle once, so the many repeated notifications during one
                ' drag give a single pending event per window.
                If wndClass.Equals("XLMAIN") Then
                    AppWindowMoveSizeSet.Add(wParam)
                ElseIf wndClass.Equals("EXCEL7") Then
                    WorkbookWindowMoveSizeSet.Add(wParam)
                End If
            ' Only the main window is tracked for min/max; workbook windows are picked up only
            ' through move/size.
            Case 1 ' HCBT_MINMAX
                If NativeMethods.GetClassName(wParam).Equals("XLMAIN") Then
                    ' If it is the app window then add to AppWindowMoveSizeSet
                    AppWindowMoveSizeSet.Add(wParam)
                End If
        End Select
        ' The next hook's result, 0 when there is none, lets Windows go ahead with the move, size
        ' or min/max; a nonzero value would stop it.
        Return NativeMethods.CallNextHookEx(CbtHookId, code, wParam, lParam)
    End Function
#End Region

#Region "Foreground Idle Hook"

    ''' <summary>
    ''' Foreground Idle Hook to detect App Idle event
    ''' </summary>
    ''' <param name="code">Hook code</param>
    ''' <param name="wParam">Not used</param>
    ''' <param name="lParam">Not used</param>
    ''' <returns>Windows API - Pass to CallNextHookEx</returns>
    ''' <remarks>The code is kept to an absolute minimum as this is because other normal system process may
    ''' be blocked while this function is executing - Microsoft recommends keeping code within Hook routines
    ''' as brief as possible</remarks>
    <System.Diagnostics.DebuggerStepThrough()>
    Private Shared Function ForegroundIdleProcHook(ByVal code As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Integer
        If code < 0 Then
            Return NativeMethods.CallNextHookEx(IdleHookId, code, wParam, lParam)
        End If
        ' Each idle callback raises at most one event. App windows go first, then workbook
        ' windows, and the general idle event fires only once both sets are empty. So a burst of
        ' resizes is spread over several idle passes, and AppForegroundIdle waits until they are
        ' all done.
        If AppWindowMoveSizeSet.Count > 0 Then
            Dim currHwnd As IntPtr = AppWindowMoveSizeSet.First()
            ' The handle is removed before the event is raised, so a handler that fails is not
            ' retried on the next idle pass. A move it causes adds the handle back.
            AppWindowMoveSizeSet.Remove(currHwnd)
            Dim eventArgs As New ExcelHookWindowResizeEventArgs(currHwnd)
            RaiseAppWindowMoveSize(eventArgs)
        ElseIf WorkbookWindowMoveSizeSet.Count > 0 Then
            Dim currHwnd As IntPtr = WorkbookWindowMoveSizeSet.First()
            WorkbookWindowMoveSizeSet.Remove(currHwnd)
            Dim eventArgs As New ExcelHookWindowResizeEventArgs(currHwnd)
            RaiseWorkbookWindowMoveSize(eventArgs)
        ElseIf IdleSubcribers.Count > 0 Then
            ' Raised only while at least one name is subscribed; the names themselves are not
            ' passed on.
            RaiseAppForegroundIdle()
        End If
        ' Continue Idle Processing
        Return NativeMethods.CallNextHookEx(IdleHookId, code, wParam, lParam)
    End Function
#End Region

#Region "Raise Events"
    ''' <summary>
    ''' Raise the Excel App Window Move Size Event
    ''' </summary>
    ''' <param name="eventArgs"></param>
    Private Shared Sub RaiseAppWindowMoveSize(ByRef eventArgs As ExcelHookWindowResizeEventArgs)
        ' Only the listed exception types are shown to the user and swallowed; any other type is
        ' not caught here.
        Try
            RaiseEvent AppWindowMoveSize(Nothing, eventArgs)
        Catch ex As Runtime.InteropServices.ExternalException
            MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
        Catch ex As ArgumentException
            MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
        Catch ex As NullReferenceException
            MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
        Catch ex As FormatException
            MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
        Catch ex As OverflowException
            MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
        End Try
        ' The parameter is ByRef, so this clears the caller's variable too.
        eventArgs = Nothing
    End Sub
    ''' <summary>
    ''' Raise the Excel SDI Window Move Size Event
    ''' </summary>
    ''' <param name="eventArgs"></param>
    Private Shared Sub RaiseWorkbookWindowMoveSize(ByRef eventArgs As ExcelHookWindowResizeEventArgs)
        Try
            RaiseEvent WorkbookWindowMoveSize(Nothing, eventArgs)
        Catch ex As Runtime.InteropServices.ExternalException
            MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
        Catch ex As ArgumentException
            MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
        Catch ex As NullReferenceException
            MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
        Catch ex As FormatException
            MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
        Catch ex As OverflowException
            MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
        End Try
        eventArgs = Nothing
    End Sub
    ''' <summary>
    ''' Raise the AppForegroundIdle Event
    ''' </summary>
    Private Shared Sub RaiseAppForegroundIdle()
        Try
            RaiseEvent AppForegroundIdle(Nothing, New ExcelHookEventArgs())
        Catch ex As Runtime.InteropServices.ExternalException
            MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
        Catch ex As ArgumentException
            MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
        Catch ex As NullReferenceException
            MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
        Catch ex As FormatException
            MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
        Catch ex As OverflowException
            MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
        End Try
    End Sub
#End Region

#End Region

End Class
End Namespace
