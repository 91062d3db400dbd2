Imports System.Runtime.InteropServices

Namespace Galtario.WinAPI
''' <summary>The shell taskbar's button list, used to show or hide a window's button.</summary>
<ComImport(), Guid("56FDF342-FD6D-11D0-958A-006097C9A090"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Friend Interface ITaskbarList
    Sub HrInit()
    Sub AddTab(ByVal hwnd As IntPtr)
    Sub DeleteTab(ByVal hwnd As IntPtr)
    Sub ActivateTab(ByVal hwnd As IntPtr)
    Sub SetActiveAlt(ByVal hwnd As IntPtr)
End Interface
End Namespace
