Imports System.Runtime.InteropServices
Imports System.Text

Namespace Galtario.WinAPI
''' <summary>
''' The Win32 calls the add-in makes. Where user32 cannot be reached (Mono on Linux), each call
''' returns what Windows returns when nothing is found, so the callers go on; SetForegroundWindow
''' activates a window of this process.
''' </summary>
Friend NotInheritable Class NativeMethods
    ''' <summary>
    ''' The class has only shared members, and the private constructor prevents any instance from
    ''' being created.
    ''' </summary>
    Private Sub New()
    End Sub

#Region "    Types"

    ''' <summary>
    ''' This is the hook procedure user32 calls. The caller must keep the delegate it passes
    ''' referenced while the hook is installed, or the garbage collector can collect it while native
    ''' code still calls it.
    ''' </summary>
    Friend Delegate Function HookCallBack(ByVal code As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Integer

    ''' <summary>
    ''' The sequential layout matches the Win32 RECT that GetWindowRect fills: four 32-bit edges in
    ''' screen coordinates, in the order left, top, right, bottom.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Friend Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

#End Region

#Region "    Imports"

    ''' <summary>
    ''' The hook handle is carried as an Integer, and UnhookWindowsHookEx and CallNextHookEx take it
    ''' back in that same form. SetLastError lets a caller read Marshal.GetLastWin32Error after a
    ''' zero result.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SetWindowsHookEx", SetLastError:=True)>
    Private Shared Function NativeSetWindowsHookEx(ByVal idHook As HookType, ByVal lpfn As HookCallBack, ByVal hMod As IntPtr, ByVal threadId As IntPtr) As Integer
    End Function

    <DllImport("user32.dll", EntryPoint:="UnhookWindowsHookEx")>
    Private Shared Function NativeUnhookWindowsHookEx(ByVal hhk As Integer) As Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="CallNextHookEx")>
    Private Shared Function NativeCallNextHookEx(ByVal hhk As Integer, ByVal code As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' CharSet.Auto picks the Unicode entry point on Windows. The StringBuilder's capacity is
    ''' passed as nMaxCount, the size of the buffer.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="GetClassName", CharSet:=CharSet.Auto)>
    Private Shared Function NativeGetClassName(ByVal hWnd As IntPtr, ByVal lpClassName As StringBuilder, ByVal nMaxCount As Integer) As Integer
    End Function

    ''' <summary>
    ''' A negative result, meaning the high bit is set, means the key is down. The low bit holds the
    ''' key's toggle state.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="GetKeyState")>
    Private Shared Function NativeGetKeyState(ByVal vKey As Integer) As Short
    End Function

    <DllImport("user32.dll", EntryPoint:="FindWindow", CharSet:=CharSet.Auto)>
    Private Shared Function NativeFindWindow(ByVal className As String, ByVal windowName As String) As IntPtr
    End Function

    ''' <summary>
    ''' This second binding of the same FindWindow entry takes the class as an IntPtr, so passing
    ''' IntPtr.Zero matches on the caption alone.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="FindWindow", CharSet:=CharSet.Auto)>
    Private Shared Function NativeFindWindowByCaption(ByVal zeroClass As IntPtr, ByVal caption As String) As IntPtr
    End Function

    <DllImport("user32.dll", EntryPoint:="GetWindowRect")>
    Private Shared Function NativeGetWindowRect(ByVal hWnd As IntPtr, ByRef rect As RECT) As Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="SetForegroundWindow")>
    Private Shared Function NativeSetForegroundWindow(ByVal hWnd As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' The String overload marshals lParam as a pointer to the text.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SendMessage", CharSet:=CharSet.Auto)>
    Private Shared Function NativeSendMessage(ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wParam As IntPtr, ByVal lParam As String) As IntPtr
    End Function

    ''' <summary>
    ''' The Integer() overload passes a pointer to the first element; SetTabStops uses it.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SendMessage")>
    Private Shared Function NativeSendMessage(ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wParam As IntPtr, ByVal lParam As Integer()) As IntPtr
    End Function

    <DllImport("urlmon.dll", EntryPoint:="CoInternetSetFeatureEnabled")>
    Private Shared Function NativeCoInternetSetFeatureEnabled(ByVal featureEntry As Integer, ByVal dwFlags As Integer, ByVal fEnable As Boolean) As Integer
    End Function

#End Region

#Region "    Wrappers"

    ''' <summary>
    ''' Each wrapper catches only DllNotFoundException and EntryPointNotFoundException; every other
    ''' exception reaches the caller. Returning 0 matches the handle SetWindowsHookEx gives on
    ''' failure, so callers treat a missing user32 like a failed hook.
    ''' </summary>
    Friend Shared Function SetWindowsHookEx(ByVal idHook As HookType, ByVal lpfn As HookCallBack, ByVal hMod As IntPtr, ByVal threadId As IntPtr) As Integer
        Try
            Return NativeSetWindowsHookEx(idHook, lpfn, hMod, threadId)
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Gives the CLR's managed thread id and makes no native call, so it works without user32 as
    ''' well.
    ''' </summary>
    Friend Shared Function GetCurrentThreadId() As Integer
        Return Threading.Thread.CurrentThread.ManagedThreadId
    End Function

    Friend Shared Function UnhookWindowsHookEx(ByVal hhk As Integer) As Boolean
        Try
            Return NativeUnhookWindowsHookEx(hhk)
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
            Return False
        End Try
    End Function

    Friend Shared Function CallNextHookEx(ByVal hhk As Integer, ByVal code As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Integer
        Try
            Return NativeCallNextHookEx(hhk, code, wParam, lParam)
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
            Return 0
        End Try
    End Function

    ''' <summary>The window class name of a window handle, or an empty string.</summary>
    Friend Shared Function GetClassName(ByVal hWnd As IntPtr) As String
        ' The buffer holds up to 256 characters, the terminating null included, and a longer name
        ' is cut short.
        Dim name As New StringBuilder(256)
        Try
            NativeGetClassName(hWnd, name, name.Capacity)
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
        End Try
        ' A failed call, or a missing user32, leaves the builder empty, so the result is "".
        Return name.ToString()
    End Function

    Friend Shared Function GetKeyState(ByVal vKey As Integer) As Short
        Try
            Return NativeGetKeyState(vKey)
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
            Return 0
        End Try
    End Function

    Friend Shared Function FindWindow(ByVal className As String, ByVal windowName As String) As IntPtr
        Try
            Return NativeFindWindow(className, windowName)
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
            Return IntPtr.Zero
        End Try
    End Function

    Friend Shared Function FindWindowByCaption(ByVal zeroClass As IntPtr, ByVal caption As String) As IntPtr
        Try
            Return NativeFindWindowByCaption(zeroClass, caption)
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
            Return IntPtr.Zero
        End Try
    End Function

    Friend Shared Function GetWindowRect(ByVal hWnd As IntPtr, ByRef rect As RECT) As Boolean
        Try
            Return NativeGetWindowRect(hWnd, rect)
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
            Return False
        End Try
    End Function

    ''' <summary>Brings the window to the front. Without user32, a window of this process is activated and
    ''' takes the keyboard focus.</summary>
    Friend Shared Function SetForegroundWindow(ByVal hWnd As IntPtr) As Boolean
        Try
            Return NativeSetForegroundWindow(hWnd)
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
            ' Control.FromHandle finds only Windows Forms controls of this process, so a foreign
            ' window or a non-Form control gives Nothing and the method returns False.
            Dim window As Form = TryCast(Control.FromHandle(hWnd), Form)
            If window Is Nothing Then Return False
            window.Activate()
            ' The result is whether the form took the focus.
            Return window.Focus()
        End Try
    End Function

    Friend Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wParam As IntPtr, ByVal lParam As String) As IntPtr
        Try
            Return NativeSendMessage(hWnd, msg, wParam, lParam)
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
            Return IntPtr.Zero
        End Try
    End Function

    ''' <summary>Sets the tab width of a multi-line text box, in characters (EM_SETTABSTOPS).</summary>
    Friend Shared Sub SetTabStops(ByVal hWnd As IntPtr, ByVal tabSize As Integer)
        ' EM_SETTABSTOPS measures tab stops in dialog units, where an average character is 4 units
        ' wide. A wParam of 1 sets one value that spaces every stop, so a tabSize of 4 gives stops
        ' every 16 units.
        Const EM_SETTABSTOPS As Integer = &HCB
        Try
            NativeSendMessage(hWnd, EM_SETTABSTOPS, New IntPtr(1), New Integer() {tabSize * 4})
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
        End Try
    End Sub

    ''' <summary>Turns off the click sound of the WebBrowser control for this process.</summary>
    Friend Shared Sub DisableWebBrowserClick()
        ' These constants are urlmon's feature index and its flag for process scope. The setting
        ' lasts until the process ends and writes nothing to the registry.
        Const FEATURE_DISABLE_NAVIGATION_SOUNDS As Integer = 21
        Const SET_FEATURE_ON_PROCESS As Integer = 2
        Try
            ' The returned HRESULT is ignored, so on failure the click sound stays on.
            NativeCoInternetSetFeatureEnabled(FEATURE_DISABLE_NAVIGATION_SOUNDS, SET_FEATURE_ON_PROCESS, True)
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
        End Try
    End Sub

#End Region

End Class
End Namespace
