Namespace SaveToDB.Forms
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormSaveLoad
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
Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormSaveLoad))
Me.PanelBottom = New System.Windows.Forms.Panel()
Me.ButtonFinish = New System.Windows.Forms.Button()
Me.ButtonHelp = New System.Windows.Forms.Button()
Me.PanelLine2 = New System.Windows.Forms.Panel()
Me.ButtonStart = New System.Windows.Forms.Button()
Me.ButtonCancel = New System.Windows.Forms.Button()
Me.PanelMiddle = New System.Windows.Forms.Panel()
Me.TableObjects = New System.Windows.Forms.DataGridView()
Me.ColumnApply = New System.Windows.Forms.DataGridViewCheckBoxColumn()
Me.ColumnSheet = New System.Windows.Forms.DataGridViewTextBoxColumn()
Me.ColumnTable = New System.Windows.Forms.DataGridViewTextBoxColumn()
Me.ColumnObject = New System.Windows.Forms.DataGridViewTextBoxColumn()
Me.ColumnUserName = New System.Windows.Forms.DataGridViewTextBoxColumn()
Me.ColumnDatabase = New System.Windows.Forms.DataGridViewTextBoxColumn()
Me.ColumnServer = New System.Windows.Forms.DataGridViewTextBoxColumn()
Me.ColumnStatus = New System.Windows.Forms.DataGridViewTextBoxColumn()
Me.BackgroundWorkerSaveLoad = New System.ComponentModel.BackgroundWorker()
Me.BindingSourceDbListObjectInfo = New System.Windows.Forms.BindingSource(Me.components)
Me.PanelBottom.SuspendLayout()
Me.PanelMiddle.SuspendLayout()
CType(Me.TableObjects, System.ComponentModel.ISupportInitialize).BeginInit()
CType(Me.BindingSourceDbListObjectInfo, System.ComponentModel.ISupportInitialize).BeginInit()
Me.SuspendLayout()
'
'PanelBottom
'
Me.PanelBottom.Controls.Add(Me.ButtonFinish)
Me.PanelBottom.Controls.Add(Me.ButtonHelp)
Me.PanelBottom.Controls.Add(Me.PanelLine2)
Me.PanelBottom.Controls.Add(Me.ButtonStart)
Me.PanelBottom.Controls.Add(Me.ButtonCancel)
Me.PanelBottom.Dock = System.Windows.Forms.DockStyle.Bottom
Me.PanelBottom.Location = New System.Drawing.Point(0, 293)
Me.PanelBottom.MinimumSize = New System.Drawing.Size(0, 36)
Me.PanelBottom.Name = "PanelBottom"
Me.PanelBottom.Size = New System.Drawing.Size(509, 36)
Me.PanelBottom.TabIndex = 1
'
'ButtonFinish
'
Me.ButtonFinish.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
Me.ButtonFinish.DialogResult = System.Windows.Forms.DialogResult.OK
Me.ButtonFinish.Location = New System.Drawing.Point(425, 6)
Me.ButtonFinish.Name = "ButtonFinish"
Me.ButtonFinish.Size = New System.Drawing.Size(75, 23)
Me.ButtonFinish.TabIndex = 8
Me.ButtonFinish.Text = "Finish"
Me.ButtonFinish.UseVisualStyleBackColor = true
'
'ButtonHelp
'
Me.ButtonHelp.Location = New System.Drawing.Point(12, 6)
Me.ButtonHelp.Name = "ButtonHelp"
Me.ButtonHelp.Size = New System.Drawing.Size(73, 23)
Me.ButtonHelp.TabIndex = 7
Me.ButtonHelp.Text = "&Help"
Me.ButtonHelp.UseVisualStyleBackColor = true
'
'PanelLine2
'
Me.PanelLine2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
Me.PanelLine2.BackColor = System.Drawing.SystemColors.ControlDark
Me.PanelLine2.Location = New System.Drawing.Point(5, 0)
Me.PanelLine2.Name = "PanelLine2"
Me.PanelLine2.Size = New System.Drawing.Size(499, 1)
Me.PanelLine2.TabIndex = 3
'
'ButtonStart
'
Me.ButtonStart.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
Me.ButtonStart.Location = New System.Drawing.Point(263, 6)
Me.ButtonStart.Name = "ButtonStart"
Me.ButtonStart.Size = New System.Drawing.Size(75, 23)
Me.ButtonStart.TabIndex = 0
Me.ButtonStart.Text = "Start"
Me.ButtonStart.UseVisualStyleBackColor = true
'
'ButtonCancel
'
Me.ButtonCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
Me.ButtonCancel.Location = New System.Drawing.Point(344, 6)
Me.ButtonCancel.Name = "ButtonCancel"
Me.ButtonCancel.Size = New System.Drawing.Size(75, 23)
Me.ButtonCancel.TabIndex = 1
Me.ButtonCancel.Text = "Cancel"
Me.ButtonCancel.UseVisualStyleBackColor = true
'
'PanelMiddle
'
Me.PanelMiddle.AutoScroll = true
Me.PanelMiddle.Controls.Add(Me.TableObjects)
Me.PanelMiddle.Dock = System.Windows.Forms.DockStyle.Fill
Me.PanelMiddle.Location = New System.Drawing.Point(0, 0)
Me.PanelMiddle.Name = "PanelMiddle"
Me.PanelMiddle.Padding = New System.Windows.Forms.Padding(5)
Me.PanelMiddle.Size = New System.Drawing.Size(509, 293)
Me.PanelMiddle.TabIndex = 3
'
'TableObjects
'
Me.TableObjects.AllowUserToAddRows = false
Me.TableObjects.AllowUserToDeleteRows = false
Me.TableObjects.AllowUserToResizeRows = false
Me.TableObjects.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
Me.TableObjects.BackgroundColor = System.Drawing.SystemColors.ControlLightLight
Me.TableObjects.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
Me.TableObjects.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
Me.TableObjects.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.ColumnApply, Me.ColumnSheet, Me.ColumnTable, Me.ColumnObject, Me.ColumnUserName, Me.ColumnDatabase, Me.ColumnServer, Me.ColumnStatus})
Me.TableObjects.Dock = System.Windows.Forms.DockStyle.Fill
Me.TableObjects.GridColor = System.Drawing.SystemColors.Control
Me.TableObjects.Location = New System.Drawing.Point(5, 5)
Me.TableObjects.MultiSelect = false
Me.TableObjects.Name = "TableObjects"
Me.TableObjects.RowHeadersVisible = false
Me.TableObjects.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.CellSelect
Me.TableObjects.ShowEditingIcon = false
Me.TableObjects.Size = New System.Drawing.Size(499, 283)
Me.TableObjects.TabIndex = 0
'
'ColumnApply
'
Me.ColumnApply.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
Me.ColumnApply.DataPropertyName = "Apply"
Me.ColumnApply.HeaderText = ""
Me.ColumnApply.MinimumWidth = 19
Me.ColumnApply.Name = "ColumnApply"
Me.ColumnApply.Width = 21
'
'ColumnSheet
'
Me.ColumnSheet.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
Me.ColumnSheet.DataPropertyName = "Sheet"
Me.ColumnSheet.HeaderText = "Sheet"
Me.ColumnSheet.Name = "ColumnSheet"
Me.ColumnSheet.ReadOnly = true
Me.ColumnSheet.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
Me.ColumnSheet.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
Me.ColumnSheet.Width = 41
'
'ColumnTable
'
Me.ColumnTable.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
Me.ColumnTable.DataPropertyName = "TableName"
Me.ColumnTable.HeaderText = "Table"
Me.ColumnTable.Name = "ColumnTable"
Me.ColumnTable.ReadOnly = true
Me.ColumnTable.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
Me.ColumnTable.Width = 40
'
'ColumnObject
'
Me.ColumnObject.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
Me.ColumnObject.DataPropertyName = "TranslatedName"
Me.ColumnObject.HeaderText = "Object"
Me.ColumnObject.Name = "ColumnObject"
Me.ColumnObject.ReadOnly = true
Me.ColumnObject.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
'
'ColumnUserName
'
Me.ColumnUserName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
Me.ColumnUserName.DataPropertyName = "UserName"
Me.ColumnUserName.HeaderText = "UserName"
Me.ColumnUserName.Name = "ColumnUserName"
Me.ColumnUserName.Width = 82
'
'ColumnDatabase
'
Me.ColumnDatabase.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
Me.ColumnDatabase.DataPropertyName = "Database"
Me.ColumnDatabase.HeaderText = "Database"
Me.ColumnDatabase.Name = "ColumnDatabase"
Me.ColumnDatabase.Width = 78
'
'ColumnServer
'
Me.ColumnServer.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
Me.ColumnServer.DataPropertyName = "Server"
Me.ColumnServer.HeaderText = "Server"
Me.ColumnServer.Name = "ColumnServer"
'
'ColumnStatus
'
Me.ColumnStatus.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
Me.ColumnStatus.DataPropertyName = "Status"
Me.ColumnStatus.HeaderText = "Status"
Me.ColumnStatus.MinimumWidth = 150
Me.ColumnStatus.Name = "ColumnStatus"
Me.ColumnStatus.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
'
'BackgroundWorkerSaveLoad
'
'
'BindingSourceDbListObjectInfo
'
Me.BindingSourceDbListObjectInfo.DataSource = GetType(SaveToDB.DbListObjectInfo)
'
'FormSaveLoad
'
Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
Me.ClientSize = New System.Drawing.Size(509, 329)
Me.Controls.Add(Me.PanelMiddle)
Me.Controls.Add(Me.PanelBottom)
Me.HelpButton = true
Me.Icon = CType(resources.GetObject("$this.Icon"),System.Drawing.Icon)
Me.MaximizeBox = false
Me.MinimizeBox = false
Me.MinimumSize = New System.Drawing.Size(525, 367)
Me.Name = "FormSaveLoad"
Me.ShowInTaskbar = false
Me.Text = "Save Table Data Changes"
Me.PanelBottom.ResumeLayout(false)
Me.PanelMiddle.ResumeLayout(false)
CType(Me.TableObjects, System.ComponentModel.ISupportInitialize).EndInit
CType(Me.BindingSourceDbListObjectInfo, System.ComponentModel.ISupportInitialize).EndInit
Me.ResumeLayout(false)

End Sub
    Friend WithEvents PanelBottom As System.Windows.Forms.Panel
    Friend WithEvents ButtonStart As System.Windows.Forms.Button
    Friend WithEvents ButtonCancel As System.Windows.Forms.Button
    Friend WithEvents PanelMiddle As System.Windows.Forms.Panel
    Friend WithEvents PanelLine2 As System.Windows.Forms.Panel
    Friend WithEvents ButtonHelp As System.Windows.Forms.Button
    Friend WithEvents TableObjects As System.Windows.Forms.DataGridView
    Friend WithEvents BindingSourceDbListObjectInfo As System.Windows.Forms.BindingSource
    Friend WithEvents BackgroundWorkerSaveLoad As System.ComponentModel.BackgroundWorker
    Friend WithEvents ColumnApply As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents ColumnSheet As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ColumnTable As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ColumnObject As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ColumnUserName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ColumnDatabase As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ColumnServer As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ColumnStatus As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ButtonFinish As System.Windows.Forms.Button
End Class
End Namespace
