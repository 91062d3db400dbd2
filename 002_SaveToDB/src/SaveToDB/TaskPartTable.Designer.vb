Namespace SaveToDB
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TaskPartTable
    Inherits TaskPartBase

    'Despeja invalidaciones de Dispose para limpiar la lista de componentes.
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

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.Table = New System.Windows.Forms.DataGridView()
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.MenuItemFormat = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuItemFormatGeneral = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuItemFormatNumber = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuItemAlignment = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuItemAlignmentLeft = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuItemAlignmentCenter = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuItemAlignmentRight = New System.Windows.Forms.ToolStripMenuItem()
        Me.AutoSizeColumnsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        CType(Me.Table, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ContextMenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Table
        '
        Me.Table.AllowUserToAddRows = False
        Me.Table.AllowUserToDeleteRows = False
        Me.Table.AllowUserToResizeRows = False
        Me.Table.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.Table.BackgroundColor = System.Drawing.SystemColors.ControlLightLight
        Me.Table.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.Table.CausesValidation = False
        Me.Table.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        Me.Table.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.Table.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Table.GridColor = System.Drawing.SystemColors.Control
        Me.Table.Location = New System.Drawing.Point(0, 0)
        Me.Table.Name = "Table"
        Me.Table.ReadOnly = True
        Me.Table.RowHeadersVisible = False
        Me.Table.ShowCellErrors = False
        Me.Table.ShowCellToolTips = False
        Me.Table.ShowEditingIcon = False
        Me.Table.ShowRowErrors = False
        Me.Table.Size = New System.Drawing.Size(300, 400)
        Me.Table.TabIndex = 0
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MenuItemFormat, Me.MenuItemAlignment, Me.AutoSizeColumnsToolStripMenuItem})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(175, 92)
        '
        'MenuItemFormat
        '
        Me.MenuItemFormat.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MenuItemFormatGeneral, Me.MenuItemFormatNumber})
        Me.MenuItemFormat.Name = "MenuItemFormat"
        Me.MenuItemFormat.Size = New System.Drawing.Size(174, 22)
        Me.MenuItemFormat.Text = "Format"
        '
        'MenuItemFormatGeneral
        '
        Me.MenuItemFormatGeneral.Name = "MenuItemFormatGeneral"
        Me.MenuItemFormatGeneral.Size = New System.Drawing.Size(118, 22)
        Me.MenuItemFormatGeneral.Text = "General"
        '
        'MenuItemFormatNumber
        '
        Me.MenuItemFormatNumber.Name = "MenuItemFormatNumber"
        Me.MenuItemFormatNumber.Size = New System.Drawing.Size(118, 22)
        Me.MenuItemFormatNumber.Text = "Number"
        '
        'MenuItemAlignment
        '
        Me.MenuItemAlignment.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MenuItemAlignmentLeft, Me.MenuItemAlignmentCenter, Me.MenuItemAlignmentRight})
        Me.MenuItemAlignment.Name = "MenuItemAlignment"
        Me.MenuItemAlignment.Size = New System.Drawing.Size(174, 22)
        Me.MenuItemAlignment.Text = "Alignment"
        '
        'MenuItemAlignmentLeft
        '
        Me.MenuItemAlignmentLeft.Name = "MenuItemAlignmentLeft"
        Me.MenuItemAlignmentLeft.Size = New System.Drawing.Size(109, 22)
        Me.MenuItemAlignmentLeft.Text = "Left"
        '
        'MenuItemAlignmentCenter
        '
        Me.MenuItemAlignmentCenter.Name = "MenuItemAlignmentCenter"
        Me.MenuItemAlignmentCenter.Size = New System.Drawing.Size(109, 22)
        Me.MenuItemAlignmentCenter.Text = "Center"
        '
        'MenuItemAlignmentRight
        '
        Me.MenuItemAlignmentRight.Name = "MenuItemAlignmentRight"
        Me.MenuItemAlignmentRight.Size = New System.Drawing.Size(109, 22)
        Me.MenuItemAlignmentRight.Text = "Right"
        '
        'AutoSizeColumnsToolStripMenuItem
        '
        Me.AutoSizeColumnsToolStripMenuItem.Name = "AutoSizeColumnsToolStripMenuItem"
        Me.AutoSizeColumnsToolStripMenuItem.Size = New System.Drawing.Size(174, 22)
        Me.AutoSizeColumnsToolStripMenuItem.Text = "Auto Size Columns"
        '
        'TaskPartTable
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Controls.Add(Me.Table)
        Me.Name = "TaskPartTable"
        Me.Size = New System.Drawing.Size(300, 400)
        CType(Me.Table, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ContextMenuStrip1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Table As System.Windows.Forms.DataGridView
    Friend WithEvents ContextMenuStrip1 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents MenuItemFormat As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuItemFormatGeneral As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuItemFormatNumber As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuItemAlignment As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuItemAlignmentLeft As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuItemAlignmentCenter As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuItemAlignmentRight As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AutoSizeColumnsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
End Class
End Namespace
