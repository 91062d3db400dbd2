' Renders tool strips with the professional renderer but paints neither border nor background,
' because both overrides are empty.
Namespace SaveToDB
Public Class ToolStripRenderer
    Inherits System.Windows.Forms.ToolStripProfessionalRenderer

    Protected Overrides Sub OnRenderToolStripBorder(e As System.Windows.Forms.ToolStripRenderEventArgs)
    End Sub

    Protected Overrides Sub OnRenderToolStripBackground(e As System.Windows.Forms.ToolStripRenderEventArgs)
    End Sub
End Class
End Namespace
