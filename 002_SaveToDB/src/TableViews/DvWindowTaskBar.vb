' Adds Excel workbook windows to the Windows taskbar or removes them from it through the
' ITaskbarList COM interface. Each window is found by caption, built as the workbook name alone or
' the name plus ":" and window number, and is touched only if its window class matches. The two
' ShowHideChildWindows overloads decide per window whether it should appear, from its visibility,
' number and state and from DvOptions.AutoHideTaskbarMdiWindows.
Imports Microsoft.Office.Interop
Imports Galtario.WinAPI
Imports Galtario.ExcelCore

Namespace TableViews

Friend NotInheritable Class DvWindowTaskBar
    Private Sub New()

    End Sub

    ''' <summary>
    ''' Returns at once when no top-level window has this caption or its class differs; any error
    ''' creating or calling the COM object jumps to L0, leaving the taskbar as it was.
    ''' </summary>
    Private Shared Sub ShowWorkbookWindowInTaskbar(ByVal caption As String, ByVal show As Boolean)
        Dim hwnd As IntPtr = NativeMethods.FindWindowByCaption(IntPtr.Zero, caption)

        If hwnd.Equals(IntPtr.Zero) OrElse _
           (Not String.Equals(NativeMethods.GetClassName(hwnd), "MS-SDIb", _
                              StringComparison.OrdinalIgnoreCase)) Then Return

        Dim taskBar As ITaskbarList

        On Error GoTo L0
        taskBar = CType(Activator.CreateInstance(Type.GetTypeFromCLSID( _
                        New Guid("56fdf344-fd6d-11d0-958a-006097c9a090"))), ITaskbarList)
        taskBar.HrInit()

        If Not show Then
            '' hide window
            taskBar.DeleteTab(hwnd)
        Else
            '' show window
            taskBar.AddTab(hwnd)
        End If

L0:

        taskBar = Nothing
    End Sub


    ''' <summary>
    ''' Walks every workbook: the window numbered 1 is always shown, under the bare name when it is
    ''' the workbook's only window; other visible windows are shown unless auto-hide is on. Book1
    ''' with two windows shows "Book1:1" and, with auto-hide on, hides "Book1:2".
    ''' </summary>
    Friend Shared Sub ShowHideChildWindows(ByVal app As Microsoft.Office.Interop.Excel.Application)
        Dim number As Integer = 1

        For Each wb As Excel.Workbook In app.Workbooks
            Dim wbname As String = wb.Name

            With wb.Windows
                For ix As Integer = 1 To .Count
                    Dim aw As Excel.Window = .Item(ix)
                    Dim wnumber As Integer = aw.WindowNumber

                    If aw.Visible Then
                        If wnumber = number Then
                            ShowWorkbookWindowInTaskbar(If(.Count = 1, wbname, wbname & ":" & number), True)
                        Else
                            ShowWorkbookWindowInTaskbar(wbname & ":" & wnumber, _
                                Not DvOptions.AutoHideTaskbarMdiWindows)
                        End If
                    End If
                Next
            End With
        Next
    End Sub

    ''' <summary>
    ''' Runs only when auto-hide is on and Excel shows windows in the taskbar; windows other than
    ''' number 1 appear only if some window of the workbook is not in the normal state.
    ''' </summary>
    Friend Shared Sub ShowHideChildWindows(ByVal wb As Microsoft.Office.Interop.Excel.Workbook, _
                                           ByVal aw As Microsoft.Office.Interop.Excel.Window)
        If (Not DvOptions.AutoHideTaskbarMdiWindows) OrElse _
           (Not wb.Application.ShowWindowsInTaskbar) Then Return

        If wb.Windows.Count = 1 Then
            ShowWorkbookWindowInTaskbar(wb.Name, True)
            Return
        End If

        Dim showChildWindows As Boolean = False
        For Each xlWindow As Microsoft.Office.Interop.Excel.Window In wb.Windows
            If xlWindow.WindowState <> Microsoft.Office.Interop.Excel.XlWindowState.xlNormal Then
                showChildWindows = True
                Exit For
            End If
        Next

        Dim number As Integer = 1
        For Each xlWindow As Microsoft.Office.Interop.Excel.Window In wb.Windows
            Dim wnumber As Integer = xlWindow.WindowNumber

            If wnumber = number Then
                ShowWorkbookWindowInTaskbar(wb.Name & ":" & number, True)
            Else
                ShowWorkbookWindowInTaskbar(wb.Name & ":" & wnumber, showChildWindows)
            End If
        Next
    End Sub

    Private Shared Property DebugWindowTaskbar As New _
                     System.Diagnostics.BooleanSwitch("DebugWindowTaskbar", _
                                                      "Debug WindowTaskbar")
End Class
End Namespace
