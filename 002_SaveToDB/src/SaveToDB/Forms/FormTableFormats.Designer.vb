Namespace SaveToDB.Forms
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormTableFormats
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
        Me.components = New System.ComponentModel.Container()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormTableFormats))
        Me.PanelBottom = New System.Windows.Forms.Panel()
        Me.PanelLine2 = New System.Windows.Forms.Panel()
        Me.ButtonHelp = New System.Windows.Forms.Button()
        Me.ButtonOK = New System.Windows.Forms.Button()
        Me.ButtonCancel = New System.Windows.Forms.Button()
        Me.TableFormats = New System.Windows.Forms.DataGridView()
        Me.ColumnApply = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.ColumnSheet = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColumnObjectName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColumnSavedInWB = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColumnSavedInDB = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColumnDatabase = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColumnServer = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.PanelTop = New System.Windows.Forms.Panel()
        Me.PanelMiddle = New System.Windows.Forms.Panel()
        Me.ButtonApplyDefaultFormat = New System.Windows.Forms.Button()
        Me.ButtonClearTableFormat = New System.Windows.Forms.Button()
        Me.ButtonClearFormatsInDatabase = New System.Windows.Forms.Button()
        Me.ButtonRestoreFormatsFromDatabase = New System.Windows.Forms.Button()
        Me.ButtonSaveFormatsInWorkbook = New System.Windows.Forms.Button()
        Me.ButtonSaveFormatsInDatabase = New System.Windows.Forms.Button()
        Me.ButtonClearFormatsInWorkbook = New System.Windows.Forms.Button()
        Me.ButtonRestoreFormatsFromWorkbook = New System.Windows.Forms.Button()
        Me.DbTableFormatInfoBindingSource = New System.Windows.Forms.BindingSource(Me.components)
        Me.PanelBottom.SuspendLayout()
        CType(Me.TableFormats, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PanelTop.SuspendLayout()
        Me.PanelMiddle.SuspendLayout()
        CType(Me.DbTableFormatInfoBindingSource, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'PanelBottom
        '
        Me.PanelBottom.Controls.Add(Me.PanelLine2)
        Me.PanelBottom.Controls.Add(Me.ButtonHelp)
        Me.PanelBottom.Controls.Add(Me.ButtonOK)
        Me.PanelBottom.Controls.Add(Me.ButtonCancel)
        Me.PanelBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.PanelBottom.Location = New System.Drawing.Point(0, 378)
        Me.PanelBottom.Name = "PanelBottom"
        Me.PanelBottom.Size = New System.Drawing.Size(664, 34)
        Me.PanelBottom.TabIndex = 0
        '
        'PanelLine2
        '
        Me.PanelLine2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PanelLine2.BackColor = System.Drawing.SystemColors.ControlDark
        Me.PanelLine2.Location = New System.Drawing.Point(5, 0)
        Me.PanelLine2.Name = "PanelLine2"
        Me.PanelLine2.Size = New System.Drawing.Size(654, 1)
        Me.PanelLine2.TabIndex = 6
        '
        'ButtonHelp
        '
        Me.ButtonHelp.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ButtonHelp.Location = New System.Drawing.Point(12, 5)
        Me.ButtonHelp.Name = "ButtonHelp"
        Me.ButtonHelp.Size = New System.Drawing.Size(75, 23)
        Me.ButtonHelp.TabIndex = 2
        Me.ButtonHelp.Text = "Help"
        Me.ButtonHelp.UseVisualStyleBackColor = True
        '
        'ButtonOK
        '
        Me.ButtonOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.ButtonOK.Location = New System.Drawing.Point(496, 5)
        Me.ButtonOK.Name = "ButtonOK"
        Me.ButtonOK.Size = New System.Drawing.Size(75, 23)
        Me.ButtonOK.TabIndex = 0
        Me.ButtonOK.Text = "OK"
        Me.ButtonOK.UseVisualStyleBackColor = True
        '
        'ButtonCancel
        '
        Me.ButtonCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ButtonCancel.Location = New System.Drawing.Point(577, 5)
        Me.ButtonCancel.Name = "ButtonCancel"
        Me.ButtonCancel.Size = New System.Drawing.Size(75, 23)
        Me.ButtonCancel.TabIndex = 1
        Me.ButtonCancel.Text = "Cancel"
        Me.ButtonCancel.UseVisualStyleBackColor = True
        '
        'TableFormats
        '
        Me.TableFormats.AllowUserToAddRows = False
        Me.TableFormats.AllowUserToDeleteRows = False
        Me.TableFormats.AllowUserToOrderColumns = True
        Me.TableFormats.AllowUserToResizeRows = False
        Me.TableFormats.BackgroundColor = System.Drawing.SystemColors.ControlLightLight
        Me.TableFormats.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.TableFormats.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.TableFormats.ColumnHeadersHeight = 21
        Me.TableFormats.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.TableFormats.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.ColumnApply, Me.ColumnSheet, Me.ColumnObjectName, Me.ColumnSavedInWB, Me.ColumnSavedInDB, Me.ColumnDatabase, Me.ColumnServer})
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.TableFormats.DefaultCellStyle = DataGridViewCellStyle2
        Me.TableFormats.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableFormats.GridColor = System.Drawing.SystemColors.Control
        Me.TableFormats.Location = New System.Drawing.Point(7, 8)
        Me.TableFormats.Name = "TableFormats"
        Me.TableFormats.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.TableFormats.RowHeadersDefaultCellStyle = DataGridViewCellStyle3
        Me.TableFormats.RowHeadersVisible = False
        Me.TableFormats.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.TableFormats.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.CellSelect
        Me.TableFormats.Size = New System.Drawing.Size(650, 298)
        Me.TableFormats.StandardTab = True
        Me.TableFormats.TabIndex = 0
        '
        'ColumnApply
        '
        Me.ColumnApply.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.ColumnApply.DataPropertyName = "Apply"
        Me.ColumnApply.Frozen = True
        Me.ColumnApply.HeaderText = ""
        Me.ColumnApply.MinimumWidth = 3
        Me.ColumnApply.Name = "ColumnApply"
        Me.ColumnApply.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.ColumnApply.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.ColumnApply.Width = 19
        '
        'ColumnSheet
        '
        Me.ColumnSheet.DataPropertyName = "SheetName"
        Me.ColumnSheet.HeaderText = "Sheet"
        Me.ColumnSheet.MinimumWidth = 3
        Me.ColumnSheet.Name = "ColumnSheet"
        Me.ColumnSheet.ReadOnly = True
        Me.ColumnSheet.Width = 60
        '
        'ColumnObjectName
        '
        Me.ColumnObjectName.DataPropertyName = "QueryObject"
        Me.ColumnObjectName.HeaderText = "Object"
        Me.ColumnObjectName.MinimumWidth = 3
        Me.ColumnObjectName.Name = "ColumnObjectName"
        Me.ColumnObjectName.ReadOnly = True
        Me.ColumnObjectName.Width = 63
        '
        'ColumnSavedInWB
        '
        Me.ColumnSavedInWB.DataPropertyName = "SavedInWBString"
        Me.ColumnSavedInWB.HeaderText = "Saved in WB"
        Me.ColumnSavedInWB.MinimumWidth = 3
        Me.ColumnSavedInWB.Name = "ColumnSavedInWB"
        Me.ColumnSavedInWB.ReadOnly = True
        Me.ColumnSavedInWB.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.ColumnSavedInWB.Width = 95
        '
        'ColumnSavedInDB
        '
        Me.ColumnSavedInDB.DataPropertyName = "SavedInDBString"
        Me.ColumnSavedInDB.HeaderText = "Saved in DB"
        Me.ColumnSavedInDB.MinimumWidth = 3
        Me.ColumnSavedInDB.Name = "ColumnSavedInDB"
        Me.ColumnSavedInDB.ReadOnly = True
        Me.ColumnSavedInDB.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.ColumnSavedInDB.Width = 92
        '
        'ColumnDatabase
        '
        Me.ColumnDatabase.DataPropertyName = "Database"
        Me.ColumnDatabase.HeaderText = "Database"
        Me.ColumnDatabase.MinimumWidth = 3
        Me.ColumnDatabase.Name = "ColumnDatabase"
        Me.ColumnDatabase.ReadOnly = True
        Me.ColumnDatabase.Width = 78
        '
        'ColumnServer
        '
        Me.ColumnServer.DataPropertyName = "Server"
        Me.ColumnServer.HeaderText = "Server"
        Me.ColumnServer.MinimumWidth = 3
        Me.ColumnServer.Name = "ColumnServer"
        Me.ColumnServer.ReadOnly = True
        Me.ColumnServer.Width = 63
        '
        'PanelTop
        '
        Me.PanelTop.Controls.Add(Me.TableFormats)
        Me.PanelTop.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelTop.Location = New System.Drawing.Point(0, 0)
        Me.PanelTop.Name = "PanelTop"
        Me.PanelTop.Padding = New System.Windows.Forms.Padding(7, 8, 7, 0)
        Me.PanelTop.Size = New System.Drawing.Size(664, 306)
        Me.PanelTop.TabIndex = 4
        '
        'PanelMiddle
        '
        Me.PanelMiddle.Controls.Add(Me.ButtonApplyDefaultFormat)
        Me.PanelMiddle.Controls.Add(Me.ButtonClearTableFormat)
        Me.PanelMiddle.Controls.Add(Me.ButtonClearFormatsInDatabase)
        Me.PanelMiddle.Controls.Add(Me.ButtonRestoreFormatsFromDatabase)
        Me.PanelMiddle.Controls.Add(Me.ButtonSaveFormatsInWorkbook)
        Me.PanelMiddle.Controls.Add(Me.ButtonSaveFormatsInDatabase)
        Me.PanelMiddle.Controls.Add(Me.ButtonClearFormatsInWorkbook)
        Me.PanelMiddle.Controls.Add(Me.ButtonRestoreFormatsFromWorkbook)
        Me.PanelMiddle.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.PanelMiddle.Location = New System.Drawing.Point(0, 306)
        Me.PanelMiddle.Name = "PanelMiddle"
        Me.PanelMiddle.Size = New System.Drawing.Size(664, 72)
        Me.PanelMiddle.TabIndex = 5
        '
        'ButtonApplyDefaultFormat
        '
        Me.ButtonApplyDefaultFormat.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ButtonApplyDefaultFormat.Location = New System.Drawing.Point(497, 43)
        Me.ButtonApplyDefaultFormat.Name = "ButtonApplyDefaultFormat"
        Me.ButtonApplyDefaultFormat.Size = New System.Drawing.Size(155, 23)
        Me.ButtonApplyDefaultFormat.TabIndex = 14
        Me.ButtonApplyDefaultFormat.Text = "Apply Default Format"
        Me.ButtonApplyDefaultFormat.UseVisualStyleBackColor = True
        '
        'ButtonClearTableFormat
        '
        Me.ButtonClearTableFormat.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ButtonClearTableFormat.Location = New System.Drawing.Point(497, 15)
        Me.ButtonClearTableFormat.Name = "ButtonClearTableFormat"
        Me.ButtonClearTableFormat.Size = New System.Drawing.Size(155, 23)
        Me.ButtonClearTableFormat.TabIndex = 13
        Me.ButtonClearTableFormat.Text = "Clear Table Format"
        Me.ButtonClearTableFormat.UseVisualStyleBackColor = True
        '
        'ButtonClearFormatsInDatabase
        '
        Me.ButtonClearFormatsInDatabase.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ButtonClearFormatsInDatabase.Location = New System.Drawing.Point(338, 43)
        Me.ButtonClearFormatsInDatabase.Name = "ButtonClearFormatsInDatabase"
        Me.ButtonClearFormatsInDatabase.Size = New System.Drawing.Size(155, 23)
        Me.ButtonClearFormatsInDatabase.TabIndex = 12
        Me.ButtonClearFormatsInDatabase.Text = "Clear in Database"
        Me.ButtonClearFormatsInDatabase.UseVisualStyleBackColor = True
        '
        'ButtonRestoreFormatsFromDatabase
        '
        Me.ButtonRestoreFormatsFromDatabase.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ButtonRestoreFormatsFromDatabase.Location = New System.Drawing.Point(177, 43)
        Me.ButtonRestoreFormatsFromDatabase.Name = "ButtonRestoreFormatsFromDatabase"
        Me.ButtonRestoreFormatsFromDatabase.Size = New System.Drawing.Size(155, 23)
        Me.ButtonRestoreFormatsFromDatabase.TabIndex = 5
        Me.ButtonRestoreFormatsFromDatabase.Text = "Restore from Database"
        Me.ButtonRestoreFormatsFromDatabase.UseVisualStyleBackColor = True
        '
        'ButtonSaveFormatsInWorkbook
        '
        Me.ButtonSaveFormatsInWorkbook.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ButtonSaveFormatsInWorkbook.Location = New System.Drawing.Point(12, 15)
        Me.ButtonSaveFormatsInWorkbook.Name = "ButtonSaveFormatsInWorkbook"
        Me.ButtonSaveFormatsInWorkbook.Size = New System.Drawing.Size(155, 23)
        Me.ButtonSaveFormatsInWorkbook.TabIndex = 1
        Me.ButtonSaveFormatsInWorkbook.Text = "Save in Workbook"
        Me.ButtonSaveFormatsInWorkbook.UseVisualStyleBackColor = True
        '
        'ButtonSaveFormatsInDatabase
        '
        Me.ButtonSaveFormatsInDatabase.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ButtonSaveFormatsInDatabase.Location = New System.Drawing.Point(12, 43)
        Me.ButtonSaveFormatsInDatabase.Name = "ButtonSaveFormatsInDatabase"
        Me.ButtonSaveFormatsInDatabase.Size = New System.Drawing.Size(155, 23)
        Me.ButtonSaveFormatsInDatabase.TabIndex = 4
        Me.ButtonSaveFormatsInDatabase.Text = "Save in Database"
        Me.ButtonSaveFormatsInDatabase.UseVisualStyleBackColor = True
        '
        'ButtonClearFormatsInWorkbook
        '
        Me.ButtonClearFormatsInWorkbook.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ButtonClearFormatsInWorkbook.Location = New System.Drawing.Point(338, 15)
        Me.ButtonClearFormatsInWorkbook.Name = "ButtonClearFormatsInWorkbook"
        Me.ButtonClearFormatsInWorkbook.Size = New System.Drawing.Size(155, 23)
        Me.ButtonClearFormatsInWorkbook.TabIndex = 3
        Me.ButtonClearFormatsInWorkbook.Text = "Clear in Workbook"
        Me.ButtonClearFormatsInWorkbook.UseVisualStyleBackColor = True
        '
        'ButtonRestoreFormatsFromWorkbook
        '
        Me.ButtonRestoreFormatsFromWorkbook.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ButtonRestoreFormatsFromWorkbook.Location = New System.Drawing.Point(177, 15)
        Me.ButtonRestoreFormatsFromWorkbook.Name = "ButtonRestoreFormatsFromWorkbook"
        Me.ButtonRestoreFormatsFromWorkbook.Size = New System.Drawing.Size(155, 23)
        Me.ButtonRestoreFormatsFromWorkbook.TabIndex = 2
        Me.ButtonRestoreFormatsFromWorkbook.Text = "Restore from Workbook"
        Me.ButtonRestoreFormatsFromWorkbook.UseVisualStyleBackColor = True
        '
        'DbTableFormatInfoBindingSource
        '
        Me.DbTableFormatInfoBindingSource.DataSource = GetType(Global.SaveToDB.Forms.DbTableFormatInfo)
        '
        'FormTableFormats
        '
        Me.AcceptButton = Me.ButtonOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.ButtonCancel
        Me.ClientSize = New System.Drawing.Size(664, 412)
        Me.Controls.Add(Me.PanelTop)
        Me.Controls.Add(Me.PanelMiddle)
        Me.Controls.Add(Me.PanelBottom)
        Me.HelpButton = True
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(680, 300)
        Me.Name = "FormTableFormats"
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Table Format Wizard"
        Me.PanelBottom.ResumeLayout(False)
        CType(Me.TableFormats, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PanelTop.ResumeLayout(False)
        Me.PanelMiddle.ResumeLayout(False)
        CType(Me.DbTableFormatInfoBindingSource, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PanelBottom As System.Windows.Forms.Panel
    Friend WithEvents ButtonOK As System.Windows.Forms.Button
    Friend WithEvents ButtonCancel As System.Windows.Forms.Button
    Friend WithEvents PanelTop As System.Windows.Forms.Panel
    Friend WithEvents ButtonHelp As System.Windows.Forms.Button
    Friend WithEvents TableFormats As System.Windows.Forms.DataGridView
    Friend WithEvents DbTableFormatInfoBindingSource As System.Windows.Forms.BindingSource
    Friend WithEvents PanelMiddle As System.Windows.Forms.Panel
    Friend WithEvents ButtonClearFormatsInDatabase As System.Windows.Forms.Button
    Friend WithEvents ButtonRestoreFormatsFromDatabase As System.Windows.Forms.Button
    Friend WithEvents ButtonSaveFormatsInWorkbook As System.Windows.Forms.Button
    Friend WithEvents ButtonSaveFormatsInDatabase As System.Windows.Forms.Button
    Friend WithEvents ButtonClearFormatsInWorkbook As System.Windows.Forms.Button
    Friend WithEvents ButtonRestoreFormatsFromWorkbook As System.Windows.Forms.Button
    Friend WithEvents PanelLine2 As System.Windows.Forms.Panel
    Friend WithEvents ButtonApplyDefaultFormat As System.Windows.Forms.Button
    Friend WithEvents ButtonClearTableFormat As System.Windows.Forms.Button
    Friend WithEvents ColumnApply As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents ColumnSheet As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ColumnObjectName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ColumnSavedInWB As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ColumnSavedInDB As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ColumnDatabase As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ColumnServer As System.Windows.Forms.DataGridViewTextBoxColumn
End Class
End Namespace
