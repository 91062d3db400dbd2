' Acts as the COM-visible object Office calls for ribbon XML and for every control callback. Each
' callback is routed to the matching MyRibbonControl held in the owning MyRibbonBase. Office calls
' GetCustomUI first, then Load hands over the IRibbonUI. After that, action callbacks and getter
' callbacks resolve the incoming IRibbonControl through GetControl. Controls missing from the
' dictionary are created and registered on first use. Action callbacks catch a fixed set of
' exception types and show them in a message box, while getters let exceptions propagate to the
' caller.
Namespace Galtario.ExcelRibbon


    ''' <summary>
    ''' Must be visible to COM so Office can call the interface method and the callback methods by
    ''' name.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Class MyRibbonExtensibility
        Implements Microsoft.Office.Core.IRibbonExtensibility

        Private Shared Property DebugEvents As New System.Diagnostics.BooleanSwitch("DebugRibbonEvents", "Debug RibbonEvents")

        ''' <summary>
        ''' The owning ribbon; its Controls dictionary is shared with every lookup here.
        ''' </summary>
        Private Ribbon As MyRibbonBase
        ''' <summary>
        ''' Reference of the most recent IRibbonControl seen, used by GetControl to skip the
        ''' dictionary lookup when Office passes the same object again.
        ''' </summary>
        Private LastRibbonControl As Microsoft.Office.Core.IRibbonControl
        ''' <summary>
        ''' Cached wrapper that corresponds to LastRibbonControl.
        ''' </summary>
        Private LastControl As MyRibbonControl

        <System.Diagnostics.DebuggerStepThrough()> _
        Friend Sub New(ByVal ribbon As MyRibbonBase)
            Me.Ribbon = ribbon
        End Sub
        <System.Diagnostics.DebuggerStepThrough()> _
        Public Function GetCustomUI(ByVal RibbonID As String) As String Implements Microsoft.Office.Core.IRibbonExtensibility.GetCustomUI
            Try
                ' Any exception is traced and Nothing is returned, so Office receives no custom
                ' XML instead of an exception.
                Return Me.Ribbon.GetCustomUI(RibbonID)
            Catch ex As Exception
                Trace.WriteLine(ex.Message)
            End Try
            Return Nothing
        End Function
        Private Function GetControl(ByVal control As Microsoft.Office.Core.IRibbonControl) As MyRibbonControl
            ' Consecutive getter calls for one control often pass the same object, e.g. GetLabel
            ' then GetEnabled on one button, so the second call returns the cached wrapper
            ' directly.
            If Not Object.ReferenceEquals(control, Me.LastRibbonControl) Then
                Me.LastRibbonControl = control
                ' TryGetValue writes Nothing into LastControl on a miss, and the next line
                ' replaces it.
                If Not Me.Ribbon.Controls.TryGetValue(control.Id, Me.LastControl) Then
                    ' Ids not created in advance are registered here on first callback, so later
                    ' lookups find the same wrapper.
                    Me.LastControl = New MyRibbonControl(Me.Ribbon, control.Id)
                    Me.Ribbon.Controls.Add(control.Id, Me.LastControl)
                End If
                ' The tag is copied only when a new reference arrives; a repeated reference keeps
                ' the tag from the earlier call.
                Me.LastControl.Tag = control.Tag
            End If
            Return Me.LastControl
        End Function
        Private Function GetControlById(ByVal Id As String) As MyRibbonControl
            Dim control As MyRibbonControl = Nothing
            ' Same lazy create-and-register as GetControl but without the reference cache, since
            ' here the id does not come from an IRibbonControl.
            If Not Me.Ribbon.Controls.TryGetValue(Id, control) Then
                control = New MyRibbonControl(Me.Ribbon, Id)
                Me.Ribbon.Controls.Add(Id, control)
            End If
            Return control
        End Function

        <System.Diagnostics.DebuggerStepThrough()> _
        Public Sub Load(ByVal ribbonUI As Microsoft.Office.Core.IRibbonUI)
            ' Storing the IRibbonUI enables MyRibbonBase.Invalidate; until this runs, invalidation
            ' is skipped.
            Me.Ribbon.RibbonUI = ribbonUI
        End Sub

        Private Shared Sub ShowError(ByVal ex As Exception)

            MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)

        End Sub

        <System.Diagnostics.DebuggerStepThrough()> _
        Public Sub ButtonClick(ByVal control As Microsoft.Office.Core.IRibbonControl)
            Try
                ' Only the five caught exception types become message boxes; any other exception
                ' propagates back to Office.
                Me.GetControl(control).DoClick()
            Catch ex As Runtime.InteropServices.ExternalException
                ShowError(ex)
            Catch ex As ArgumentException
                ShowError(ex)
            Catch ex As NullReferenceException
                ShowError(ex)
            Catch ex As FormatException
                ShowError(ex)
            Catch ex As OverflowException
                ShowError(ex)
            End Try
        End Sub

        <System.Diagnostics.DebuggerStepThrough()> _
        Public Sub CheckBoxClick(ByVal control As Microsoft.Office.Core.IRibbonControl, ByVal pressed As Boolean)
            Try
                ' Forwards the new pressed state as reported by Office.
                Me.GetControl(control).DoCheckBoxClick(pressed)
            Catch ex As Runtime.InteropServices.ExternalException
                ShowError(ex)
            Catch ex As ArgumentException
                ShowError(ex)
            Catch ex As NullReferenceException
                ShowError(ex)
            Catch ex As FormatException
                ShowError(ex)
            Catch ex As OverflowException
                ShowError(ex)
            End Try
        End Sub
        <System.Diagnostics.DebuggerStepThrough()> _
        Public Sub ItemClick(ByVal control As Microsoft.Office.Core.IRibbonControl, ByVal selectedId As String, ByVal selectedIndex As Integer)
            Try
                ' Only selectedIndex is forwarded; selectedId is ignored.
                Me.GetControl(control).DoClick(selectedIndex)
            Catch ex As Runtime.InteropServices.ExternalException
                ShowError(ex)
            Catch ex As ArgumentException
                ShowError(ex)
            Catch ex As NullReferenceException
                ShowError(ex)
            Catch ex As FormatException
                ShowError(ex)
            Catch ex As OverflowException
                ShowError(ex)
            End Try
        End Sub

        <System.Diagnostics.DebuggerStepThrough()> _
        Public Sub DynamicMenuItemClick(ByVal control As Microsoft.Office.Core.IRibbonControl)
            Try
                ' With no tag, the clicked item is treated like an ordinary button.
                If String.IsNullOrEmpty(control.Tag) Then
                    Me.GetControl(control).DoClick()
                Else
                    ' A non-empty tag names the owning control, which receives the id of the
                    ' clicked item; the owner is created if it is not registered yet.
                    Me.GetControlById(control.Tag).DoDynamicMenuItemClick(control.Id)
                End If
            Catch ex As Runtime.InteropServices.ExternalException

                ShowError(ex)
            Catch ex As ArgumentException

                ShowError(ex)
            Catch ex As NullReferenceException

                ShowError(ex)
            Catch ex As FormatException

                ShowError(ex)
            Catch ex As OverflowException

                ShowError(ex)
            End Try
        End Sub
        <System.Diagnostics.DebuggerStepThrough()> _
        Public Sub SelectionChanged(ByVal control As Microsoft.Office.Core.IRibbonControl, ByVal selectedId As String, ByVal selectedIndex As Integer)
            Try
                ' As with ItemClick, the selection is identified by index alone.
                Me.GetControl(control).DoSelectionChanged(selectedIndex)
            Catch ex As Runtime.InteropServices.ExternalException
                ShowError(ex)
            Catch ex As ArgumentException
                ShowError(ex)
            Catch ex As NullReferenceException
                ShowError(ex)
            Catch ex As FormatException
                ShowError(ex)
            Catch ex As OverflowException
                ShowError(ex)
            End Try
        End Sub
        <System.Diagnostics.DebuggerStepThrough()> _
        Public Sub TextChanged(ByVal control As Microsoft.Office.Core.IRibbonControl, ByVal text As String)
            Try
                ' The edited text is forwarded unchanged; the same exception types are caught as
                ' in the other actions.
                Me.GetControl(control).DoTextChanged(text)
            Catch ex As Runtime.InteropServices.ExternalException
                ShowError(ex)
            Catch ex As ArgumentException
                ShowError(ex)
            Catch ex As NullReferenceException
                ShowError(ex)
            Catch ex As FormatException
                ShowError(ex)
            Catch ex As OverflowException
                ShowError(ex)
            End Try

        End Sub

        <System.Diagnostics.DebuggerStepThrough()> _
        Public Function GetContent(ByVal control As Microsoft.Office.Core.IRibbonControl) As String

            ' Unlike the action callbacks, getters have no handler, so any failure goes straight
            ' back to Office.
            Return Me.GetControl(control).Content()
        End Function

        <System.Diagnostics.DebuggerStepThrough()> _
        Public Function GetSelectedItemIndex(ByVal control As Microsoft.Office.Core.IRibbonControl) As Integer
            Return Me.GetControl(control).SelectedItemIndex
        End Function
        <System.Diagnostics.DebuggerStepThrough()> _
        Public Function GetItemCount(ByVal control As Microsoft.Office.Core.IRibbonControl) As Integer
            ' Office calls this before the per-index item getters, and the count it returns bounds
            ' the indexes they receive.
            Return Me.GetControl(control).Items.Count
        End Function
        <System.Diagnostics.DebuggerStepThrough()> _
        Public Function GetItemLabel(ByVal control As Microsoft.Office.Core.IRibbonControl, ByVal index As Integer) As String
            ' The index is passed straight to Items.Item without a range check.
            Return Me.GetControl(control).Items.Item(index).Label
        End Function
        <System.Diagnostics.DebuggerStepThrough()> _
        Public Function GetItemScreenTip(ByVal control As Microsoft.Office.Core.IRibbonControl, ByVal index As Integer) As String
            Return Me.GetControl(control).Items.Item(index).ScreenTip
        End Function
        <System.Diagnostics.DebuggerStepThrough()> _
        Public Function GetItemSuperTip(ByVal control As Microsoft.Office.Core.IRibbonControl, ByVal index As Integer) As String
            Return Me.GetControl(control).Items.Item(index).SuperTip
        End Function
        <System.Diagnostics.DebuggerStepThrough()> _
        Public Function GetText(ByVal control As Microsoft.Office.Core.IRibbonControl) As String
            ' Returns the stored text, the value TextChanged forwards when the user edits it.
            Return Me.GetControl(control).Text
        End Function
        <System.Diagnostics.DebuggerStepThrough()> _
        Public Function GetVisible(ByVal control As Microsoft.Office.Core.IRibbonControl) As Boolean
            ' Read on each visibility request; Invalidate on the base causes Office to ask again.
            Return Me.GetControl(control).Visible
        End Function
        <System.Diagnostics.DebuggerStepThrough()> _
        Public Function GetEnabled(ByVal control As Microsoft.Office.Core.IRibbonControl) As Boolean
            Return Me.GetControl(control).Enabled
        End Function
        <System.Diagnostics.DebuggerStepThrough()> _
        Public Function GetPressed(ByVal control As Microsoft.Office.Core.IRibbonControl) As Boolean
            Return Me.GetControl(control).Pressed
        End Function
        <System.Diagnostics.DebuggerStepThrough()> _
        Public Function GetLabel(ByVal control As Microsoft.Office.Core.IRibbonControl) As String
            Return Me.GetControl(control).Label
        End Function
        <System.Diagnostics.DebuggerStepThrough()> _
        Public Function GetScreenTip(ByVal control As Microsoft.Office.Core.IRibbonControl) As String
            Return Me.GetControl(control).ScreenTip
        End Function
        <System.Diagnostics.DebuggerStepThrough()> _
        Public Function GetSuperTip(ByVal control As Microsoft.Office.Core.IRibbonControl) As String
            Return Me.GetControl(control).SuperTip
        End Function
        Public Function GetImage(ByVal control As Microsoft.Office.Core.IRibbonControl) As Object
            ' Returned as Object because the image is passed back to Office as is, without
            ' conversion here.
            Return Me.GetControl(control).Image
        End Function
    End Class
End Namespace
