' Extension helpers for the Excel application that change screen updating only when the setting
' differs, report usable window height and width, and detect cell edit mode. When the version
' string compares at or above "15.0", both sizes come from one measurement that briefly maximizes
' the active window with events off. The result is cached in shared module fields that both size
' functions read; otherwise Excel's own usable sizes are returned. Edit mode is inferred from a
' built-in command bar control being disabled.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core

Friend Module ApplicationExtensions
    ' 1 to activate debug messages
    Private DebugScreenUpdating As New System.Diagnostics.BooleanSwitch("DebugScreenUpdating", "Debug ScreenUpdating")

    <System.Runtime.CompilerServices.Extension()>
    Sub ScreenUpdatingLogged(ByVal app As Excel.Application, ByVal logName As String, ByVal screenUpdating As Boolean)
        ' Returning early when the state already matches skips a needless write to Excel.
        If app.ScreenUpdating = screenUpdating Then
            Exit Sub
        End If

        app.ScreenUpdating = screenUpdating
    End Sub

    Private _UsableHeight As Double = 0
    Private _UsableWidth As Double = 0

    ''' <summary>
    ''' One maximize fills both cached fields, and Finally puts the window back in its prior state
    ''' even if a read fails.
    ''' </summary>
    Private Sub CalculateAppHeightAndWidth(ByVal app As Excel.Application)
        Dim ActiveWindow As Excel.Window = app.ActiveWindow
        Dim State As Excel.XlWindowState = ActiveWindow.WindowState
        Dim EnableEvents As Boolean = app.EnableEvents

        ' Events are off so the temporary maximize and restore fire no window event handlers.
        app.EnableEvents = False
        Try
            ActiveWindow.WindowState = Excel.XlWindowState.xlMaximized
            ' Both sizes shrink by 12, so a maximized height of 800 is stored as 788.
            _UsableHeight = ActiveWindow.Height - 12
            _UsableWidth = ActiveWindow.Width - 12

        Finally
            ActiveWindow.WindowState = State
            ' Events are turned back on only if they were on before; otherwise the False set above
            ' already matches the original.
            If EnableEvents Then
                app.EnableEvents = EnableEvents
            End If
        End Try
    End Sub

    <System.Runtime.CompilerServices.Extension()> _
    Public Function AppUsableHeight(ByVal app As Excel.Application) As Double
        If app.Version >= "15.0" Then
            'This is a progression due to Excel 2013 updates.
            If _UsableHeight = 0 Then
                CalculateAppHeightAndWidth(app)
            End If
            Return _UsableHeight

        Else
            Return app.UsableHeight
        End If
    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Public Function AppUsableWidth(ByVal app As Excel.Application) As Double
        If app.Version >= "15.0" Then
            If _UsableWidth = 0 Then
                CalculateAppHeightAndWidth(app)
            End If
            Return _UsableWidth

        Else
            Return app.UsableWidth
        End If
    End Function

    ''' <summary>
    ''' Checks Enabled flag of Duplicate command to make sure of edit either edit mode or enter mode.
    ''' </summary>
    ''' <param name="app"></param>
    ''' <returns>True for edit mode.</returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    Friend Function AppInEditMode(ByVal app As Excel.Application) As Boolean
        Dim msoControl = app.CommandBars("Worksheet Menu Bar").FindControl(MsoControlType.msoControlButton, 18, Type.Missing, Type.Missing, True)

        ' A control that cannot be found counts as not in edit mode.
        Return (Not msoControl Is Nothing AndAlso msoControl.Enabled = False)
    End Function
End Module
