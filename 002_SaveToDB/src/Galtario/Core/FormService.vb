Imports System.Windows.Forms.VisualStyles

Namespace Galtario.Core
''' <summary>
''' Layout and painting helpers shared by the add-in's forms.
''' </summary>
Friend NotInheritable Class FormService
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Makes form larger so that grid shows all its columns and rows (plus extraHeight pixels),
    ''' within the working area of the form's screen. The form never gets smaller.
    ''' </summary>
    Friend Shared Sub ResizeFormByDataGridView(form As Form, grid As DataGridView, Optional extraHeight As Integer = 0)
        Dim width = grid.Columns.GetColumnsWidth(DataGridViewElementStates.Visible) +
            If(grid.RowHeadersVisible, grid.RowHeadersWidth, 0) + SystemInformation.VerticalScrollBarWidth + 2
        Dim height = grid.Rows.GetRowsHeight(DataGridViewElementStates.Visible) +
            If(grid.ColumnHeadersVisible, grid.ColumnHeadersHeight, 0) + extraHeight + 2
        Dim area = Screen.FromControl(form).WorkingArea
        form.Width = Math.Min(area.Width, form.Width + Math.Max(0, width - grid.ClientSize.Width))
        form.Height = Math.Min(area.Height, form.Height + Math.Max(0, height - grid.ClientSize.Height))
    End Sub

    ''' <summary>Paints a cell as a check box that cannot be changed.</summary>
    Friend Shared Sub DrawReadOnlyCheckBox(e As DataGridViewCellPaintingEventArgs, renderWithVisualStyles As Boolean, checked As Boolean)
        e.PaintBackground(e.CellBounds, False)
        Dim size As New Size(13, 13)
        Dim location As New Point(e.CellBounds.X + (e.CellBounds.Width - size.Width) \ 2,
                                  e.CellBounds.Y + (e.CellBounds.Height - size.Height) \ 2)
        If renderWithVisualStyles Then
            CheckBoxRenderer.DrawCheckBox(e.Graphics, location,
                If(checked, CheckBoxState.CheckedDisabled, CheckBoxState.UncheckedDisabled))
        Else
            ControlPaint.DrawCheckBox(e.Graphics, New Rectangle(location, size),
                ButtonState.Inactive Or If(checked, ButtonState.Checked, ButtonState.Normal))
        End If
        e.Handled = True
    End Sub

End Class
End Namespace
