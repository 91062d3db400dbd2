' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): Excel's main window, whose handle Application.Hwnd gives.

Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>Excel's main window: the keys sent to it go into the active cell as Excel's grid takes them. A
    ''' character starts an entry, Backspace starts an empty one (or takes back a character), Ctrl+V pastes the
    ''' clipboard's text, Alt+Enter adds a line break, and Enter writes the entry into the active cell as typing
    ''' does.</summary>
    Friend Class ApplicationWindow
        Inherits Form

        Private ReadOnly _Application As Application
        Private _Entry As Text.StringBuilder
        ''' <summary>Per Enter pressed, whether with Alt: Mono raises the key presses after all key downs.</summary>
        Private ReadOnly _Enters As New Queue(Of Boolean)

        ''' <summary>Mono's SendKeys sends a key its X key table lacks as the character of the key's code: {F1} as "p"
        ''' (into the focused control), Alt as no key. The function keys and Alt get their X keys.</summary>
        Friend Shared Sub MapSendKeys()
            Dim table As Integer() = TryCast(Type.GetType("System.Windows.Forms.X11Keyboard, System.Windows.Forms")?.GetField("nonchar_vkey_key", Global.System.Reflection.BindingFlags.NonPublic Or Global.System.Reflection.BindingFlags.Static)?.GetValue(Nothing), Integer())
            If table Is Nothing Then Return
            For key As Integer = Keys.F1 To Keys.F12
                table(key) = &HFFBE + key - Keys.F1
            Next
            table(Keys.Menu) = &HFFE9
        End Sub

        Friend Sub New(application As Application)
            _Application = application
            Text = "Excel"
            ClientSize = New Drawing.Size(300, 60)
        End Sub

        Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
            MyBase.OnKeyDown(e)
            If e.KeyCode = Keys.Enter Then _Enters.Enqueue(e.Alt)
        End Sub

        Protected Overrides Sub OnKeyPress(e As KeyPressEventArgs)
            MyBase.OnKeyPress(e)
            Select Case e.KeyChar
                Case ControlChars.Back
                    If _Entry Is Nothing OrElse _Entry.Length = 0 Then _Entry = New Text.StringBuilder() Else _Entry.Length -= 1
                Case ChrW(22)
                    _Entry = If(_Entry, New Text.StringBuilder()).Append(Clipboard.GetText())
                Case ControlChars.Cr
                    If _Enters.Count > 0 AndAlso _Enters.Dequeue() Then
                        _Entry = If(_Entry, New Text.StringBuilder()).Append(ControlChars.Lf)
                        Return
                    End If
                    If _Entry Is Nothing Then Return
                    Dim entry As String = _Entry.ToString()
                    _Entry = Nothing
                    _Application.TypeValue(_Application.ActiveCell, entry)
                Case Else
                    If Not Char.IsControl(e.KeyChar) Then _Entry = If(_Entry, New Text.StringBuilder()).Append(e.KeyChar)
            End Select
            e.Handled = True
        End Sub

        ''' <summary>On an X display without a window manager, which would make the focused window the active one,
        ''' the window takes the input focus itself when it gets the focus, as SendKeys sends to the active window.</summary>
        Protected Overrides Sub OnGotFocus(e As EventArgs)
            MyBase.OnGotFocus(e)
            If ActiveForm IsNot Nothing OrElse Environment.OSVersion.Platform <> PlatformID.Unix Then Return
            Dim display As IntPtr = XOpenDisplay(IntPtr.Zero)
            If display = IntPtr.Zero Then Return
            XSetInputFocus(display, Handle, 2, IntPtr.Zero)
            XCloseDisplay(display)
        End Sub

        <DllImport("libX11")>
        Private Shared Function XOpenDisplay(name As IntPtr) As IntPtr
        End Function

        <DllImport("libX11")>
        Private Shared Function XSetInputFocus(display As IntPtr, window As IntPtr, revertTo As Integer, time As IntPtr) As Integer
        End Function

        <DllImport("libX11")>
        Private Shared Function XCloseDisplay(display As IntPtr) As Integer
        End Function

    End Class

End Namespace
