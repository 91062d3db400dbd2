' Builds a combo box grid column whose cells edit through a custom control. The column sets the
' cell template, and the cell names the control type. The control keeps the arrow, Home, End and
' page keys for itself instead of passing them to the grid.
Namespace SaveToDB.Forms
	Public Class DataGridViewComboBoxColumnEdit
		Inherits DataGridViewComboBoxColumn
		Public Sub New()
			CellTemplate = New DataGridViewComboBoxCellEdit()
		End Sub
	End Class

	Public Class DataGridViewComboBoxCellEdit
		Inherits DataGridViewComboBoxCell

		Public Overrides ReadOnly Property EditType() As Type
			Get
				Return GetType(DataGridViewComboBoxEditingControlEdit)
			End Get
		End Property
	End Class

	Public Class DataGridViewComboBoxEditingControlEdit
		Inherits DataGridViewComboBoxEditingControl

		Public Overrides Function EditingControlWantsInputKey(ByVal keyData As Keys, ByVal dataGridViewWantsInputKey As Boolean) As Boolean
			' Masking with Keys.KeyCode ignores modifiers, so Shift+Up is also kept.
			Select Case keyData And Keys.KeyCode
				Case Keys.Up, Keys.Down, Keys.Left, Keys.Right, Keys.Home, Keys.[End], Keys.PageUp, Keys.PageDown
					Return True
				Case Else
					Return MyBase.EditingControlWantsInputKey(keyData, dataGridViewWantsInputKey)
			End Select
		End Function
	End Class
End Namespace
