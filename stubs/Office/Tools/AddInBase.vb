' Stand-in for VSTO's Microsoft.Office.Tools.AddInBase: the base of an add-in's ThisAddIn class.
' The host program (stubs/ExcelHost, or a test) plays the VSTO runtime: it creates the add-in,
' sets its Application, starts it, and asks it for its ribbon and automation objects.

Namespace Microsoft.Office.Tools

    Public MustInherit Class AddInBase

        Public Event Startup As EventHandler
        Public Event Shutdown As EventHandler

        Public ReadOnly Property CustomTaskPanes As New CustomTaskPaneCollection()

        ''' <summary>The object handed to Office as the ribbon's IRibbonExtensibility.</summary>
        Protected Overridable Function CreateRibbonExtensibilityObject() As Object
            Return Nothing
        End Function

        ''' <summary>The object other programs reach as COMAddIns(name).Object.</summary>
        Protected Overridable Function RequestComAddInAutomationService() As Object
            Return Nothing
        End Function

        Public Function GetRibbonExtensibilityObject() As Object
            Return CreateRibbonExtensibilityObject()
        End Function

        Public Function GetAutomationObject() As Object
            Return RequestComAddInAutomationService()
        End Function

        Public Sub OnStartup()
            RaiseEvent Startup(Me, EventArgs.Empty)
        End Sub

        Public Sub OnShutdown()
            RaiseEvent Shutdown(Me, EventArgs.Empty)
            CustomTaskPanes.Clear()
        End Sub

    End Class

    ''' <summary>The add-in's task panes: Add makes a pane that hosts a user control, docked right at the control's size.</summary>
    Public Class CustomTaskPaneCollection
        Implements IEnumerable

        Private ReadOnly Items As New List(Of CustomTaskPane)

        Public Function Add(control As System.Windows.Forms.UserControl, title As String) As CustomTaskPane
            Dim pane As New CustomTaskPane() With {.Control = control, .Title = title, .Width = control.Width, .Height = control.Height}
            pane.CreateWindow()
            Items.Add(pane)
            Return pane
        End Function

        Public Function Remove(pane As CustomTaskPane) As Boolean
            pane.CloseWindow()
            Return Items.Remove(pane)
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As CustomTaskPane
            Get
                Return Items(index)
            End Get
        End Property

        Public Sub Clear()
            Items.ForEach(Sub(pane) pane.CloseWindow())
            Items.Clear()
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator()
        End Function

    End Class

End Namespace
