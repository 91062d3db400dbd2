Imports System.ComponentModel

Namespace TableViews.Forms
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormCalendar
  Inherits System.Windows.Forms.Form

  'Form overrides dispose to clean up the component list.
  <System.Diagnostics.DebuggerNonUserCode()> _
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    Try
      If disposing AndAlso components IsNot Nothing Then
        components.Dispose()
      End If
    Finally
      MyBase.Dispose(disposing)
    End Try
  End Sub

  'Required by the Windows Form Designer
  Private components As System.ComponentModel.IContainer

  'NOTE: The following procedure is required by the Windows Form Designer
  'It can be modified using the Windows Form Designer.  
  'Do not modify it using the code editor.
  <System.Diagnostics.DebuggerStepThrough()> _
  Private Sub InitializeComponent()
    Me.MonthCalendar1 = New System.Windows.Forms.MonthCalendar()
    Me.SuspendLayout()
    '
    'MonthCalendar1
    '
    Me.MonthCalendar1.Location = New System.Drawing.Point(0, 0)
    Me.MonthCalendar1.MaxSelectionCount = 1
    Me.MonthCalendar1.Name = "MonthCalendar1"
    Me.MonthCalendar1.ShowWeekNumbers = True
    Me.MonthCalendar1.TabIndex = 0
    '
    'FormCalendar
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(187, 163)
    Me.Controls.Add(Me.MonthCalendar1)
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
    Me.KeyPreview = True
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.Name = "FormCalendar"
    Me.ShowIcon = False
    Me.ShowInTaskbar = False
    Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
    Me.Text = "SaveToDB Calendar"
    Me.ResumeLayout(False)

  End Sub
  Friend WithEvents MonthCalendar1 As System.Windows.Forms.MonthCalendar
End Class
End Namespace
