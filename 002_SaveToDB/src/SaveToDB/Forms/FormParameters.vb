Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Windows.Forms.VisualStyles
Imports Galtario.Core
Imports Galtario.Data

Namespace SaveToDB.Forms
Public Class FormParameters
    Inherits Form

''' <summary>
''' Help topic passed to AppHelp by the title-bar help button, F1 and ButtonHelp alike.
''' </summary>
Const TopicId As String = "1033"

    Dim _DisableEsc As Boolean
    ''' <summary>
    ''' When set to True before the form loads, Form_Load removes CancelButton, so Esc no longer
    ''' closes the dialog.
    ''' </summary>
    Friend Property DisableEsc() As Boolean
        Get
            Return _DisableEsc
         End Get
        Set(ByVal value As Boolean)
            _DisableEsc = value
        End Set
    End Property

    Dim _BaseConnectionInfo As DbConnectedObjectInfo
    ''' <summary>
    ''' The caller's object. The form reads it on load and writes to it only from
    ''' UpdateCommandParameters (OK) and CancelLoadedValues (Cancel).
    ''' </summary>
    Friend Property BaseConnectionInfo() As DbConnectedObjectInfo
        Get
            Return _BaseConnectionInfo
         End Get
        Set(ByVal value As DbConnectedObjectInfo)
            _BaseConnectionInfo = value
        End Set
    End Property

    ''' <summary>
    ''' Working copy created in Form_Load; value edits in the grid go into its CommandRibbonValue as
    ''' soon as they are made.
    ''' </summary>
    Dim ConnectionInfo As DbConnectedObjectInfo

    ''' <summary>
    ''' Input fields shown in the grid, in row order, so Fields(e.RowIndex) is the field for any
    ''' grid row.
    ''' </summary>
    Dim Fields As List(Of DbFieldBaseInfo) = New List(Of DbFieldBaseInfo)
    ''' <summary>
    ''' Non-field parameters with value queries whose lists are loaded on their first drop-down; a
    ''' name is removed once its list is loaded.
    ''' </summary>
    Dim ValuesToLoad As HashSet(Of String) = New HashSet(Of String)
    Dim RenderWithVisualStyles As Boolean
    ''' <summary>
    ''' Header check box laid over the select column; it is only added when that column is visible.
    ''' </summary>
    Dim CheckBoxSelectAll As CheckBox = New CheckBox
    ''' <summary>
    ''' Context of the last grid data error, which is recorded instead of being thrown.
    ''' </summary>
    Dim LastMessage As String

    ''' <summary>
    ''' Commits the dialog. Objects with parameter support only get the grid values of their input
    ''' parameters. Tables and views also get selection and ribbon flags per field, and fields left
    ''' out of the grid are cleaned up too.
    ''' </summary>
    Private Sub UpdateCommandParameters()

        ' Saves what was edited in the working copy, then turns auto-save back on, reversing the
        ' setting made in Form_Load.
        ConnectionInfo.SaveValues()
        ConnectionInfo.AutoSaveValues = True

        With BaseConnectionInfo
            .ResetCommandText()

            If .ObjectType.IsParametersSupported Then

                Dim I As Integer

                For I = 0 To Fields.Count - 1
                    Dim field As DbFieldBaseInfo = Fields(I)
                    If field.IsInputParameter Then
                        .CommandRibbonValue(field.Name) = CStr(TableParameters.Rows(I).Cells(ColumnValue.Index).Value)
                    End If
                Next

            Else

                ' Case-insensitive sets, so the later pass over the base object's fields matches
                ' names regardless of case.
                Dim Params As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                Dim Selected As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                Dim I As Integer

                For I = 0 To Fields.Count - 1
                    Dim field As DbFieldBaseInfo = Fields(I)

                    field.SkipSelect = Not CBool(TableParameters.Rows(I).Cells(ColumnSelect.Index).Value)
                    field.IsOnRibbon = CBool(TableParameters.Rows(I).Cells(ColumnWhere.Index).Value)

                    If Not field.SkipSelect Then Selected.Add(field.Name)
                    If field.IsOnRibbon Then
                        Params.Add(field.Name)
                        ' A list whose only entry has an empty key holds no real values yet, so
                        ' they are loaded now and a filter placed on the ribbon has a list. A
                        ' failed load only shows the message and the loop goes on.
                        If field.Values.Count = 1 Then
                            Dim FirstItem As KeyValuePair(Of String, Object) = field.Values(0)
                            If FirstItem.Key = String.Empty Then
                                If Not DbLoader.LoadFieldValues(ConnectionInfo, field, False) Then
                                    DbLoader.ShowLastMessage()
                                End If
                            End If
                        End If
                        .CommandRibbonValue(field.Name) = CStr(TableParameters.Rows(I).Cells(ColumnValue.Index).Value)
                    Else
                        ' Fields taken off the ribbon lose both their command value and their
                        ' value list.
                        .CommandValues.Remove(field.Name)
                        field.ClearValues()
                    End If

                Next
                ' Second pass over every field of the base object, including fields that have no
                ' grid row. A field still on the ribbon but not ticked in the grid is taken off. A
                ' field not in Selected, such as one without a row, becomes SkipSelect.
                For Each field As DbFieldBaseInfo In .Fields
                    If Not Params.Contains(field.Name) Then
                        If field.IsOnRibbon Then
                            .CommandValues.Remove(field.Name)
                            field.IsOnRibbon = False
                            field.ClearValues()
                        End If
                    End If
                    field.SkipSelect = Not Selected.Contains(field.Name)
                Next


            End If
        End With

    End Sub

    ''' <summary>
    ''' For objects without parameter support, drops the value lists of fields that are not on the
    ''' ribbon, so lists loaded while the dialog was open are discarded. Ribbon fields keep theirs.
    ''' </summary>
    Private Sub CancelLoadedValues()
        If Not BaseConnectionInfo.ObjectType.IsParametersSupported Then
            For Each field As DbFieldBaseInfo In BaseConnectionInfo.Fields
                If Not field.IsOnRibbon Then
                    field.ClearValues()
                End If
            Next
        End If

    End Sub

    Private Sub Form_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        If DisableEsc Then CancelButton = Nothing

        ' Edits go into this copy. With AutoSaveValues off, nothing is saved until
        ' UpdateCommandParameters calls SaveValues.
        ConnectionInfo = New DbConnectedObjectInfo(BaseConnectionInfo.DbWorkbook)

        ConnectionInfo.CopyFromConnectedObject(BaseConnectionInfo, False)
        ConnectionInfo.AutoSaveValues = False

        ' Load list of values

        Dim HasNoQueryParams As Boolean = False
        Dim HasValueQuery As Boolean = False
        Dim HasNoValues As Boolean = False

        ' Sorts the command fields in one pass. Any field with a value query sets HasValueQuery,
        ' and those that are not fields are queued in ValuesToLoad. Any field without a query sets
        ' HasNoQueryParams. An empty list sets HasNoValues, which triggers a single LoadValues
        ' call for all of them.
        For Each Param As DbFieldBaseInfo In ConnectionInfo.CommandFields
            If Param.HasValueQuery Then
                HasValueQuery = True
                If Not Param.IsField Then ValuesToLoad.Add(Param.Name)
                If Param.Values.Count = 0 Then HasNoValues = True
            Else
                HasNoQueryParams = True
            End If
        Next
        If HasNoValues Then
            DbLoader.LoadValues(ConnectionInfo, False)
            HasNoValues = False
        End If

        For Each field As DbFieldBaseInfo In ConnectionInfo.CommandFields
            ' Keeps fields, and parameters that are not context parameters, but only if they are
            ' input parameters.
            If field.IsField OrElse Not field.IsContextParameter Then
                If field.IsInputParameter Then
                    ' Not deleted and input parameters use in-cell controls plus "..." button
                    Fields.Add(field)
                End If
            End If
        Next

        ' Display parameters in the table
        ColumnSelect.Visible = ConnectionInfo.ObjectType.IsDbTableOrView
        ColumnWhere.Visible = ConnectionInfo.ObjectType.IsDbTableOrView
        ' The edit-button column appears only for objects with parameter support that have at
        ' least one parameter without a value query.
        ColumnEdit.Visible = If(ConnectionInfo.ObjectType.IsParametersSupported, HasNoQueryParams, False)

        ' A combo box column rejects cell values missing from its Items with a DataError. So an
        ' empty item and every initial value are added to the column's items before rows are
        ' filled.
        ColumnValue.Items.Add(String.Empty)
        Dim AllSelected As Boolean = True

        For I As Integer = 0 To Fields.Count - 1
            Dim field As DbFieldBaseInfo = Fields(I)
            Dim Value As String = ConnectionInfo.CommandRibbonValue(field.Name)
            If Not ColumnValue.Items.Contains(Value) Then ColumnValue.Items.Add(Value)
            ' Fields keep their own ribbon flag, and parameters default to on for the first six
            ' rows. With 8 parameters, rows 0 to 5 start ticked and rows 6 and 7 unticked.
            Dim IsOnRibbon As Boolean = If(field.IsField, field.IsOnRibbon, I < 6)

            Dim Index As Integer = TableParameters.Rows.Add
            Dim Row As DataGridViewRow = TableParameters.Rows(Index)
            If Not field.CanOnRibbon Then
                Row.Cells(ColumnWhere.Index).ReadOnly = True
                Row.Cells(ColumnValue.Index).ReadOnly = True
            ElseIf field.IsField Then

                ' When value queries exist, a field's ribbon box is locked. A field without its
                ' own query is also forced off the ribbon, gets no value and has its value cell
                ' locked.
                If HasValueQuery Then   ' Not DbTableOrView
                    Row.Cells(ColumnWhere.Index).ReadOnly = True
                    If Not field.HasValueQuery Then ' Non parameter
                        IsOnRibbon = False
                        Value = Nothing
                        Row.Cells(ColumnValue.Index).ReadOnly = True
                    End If
                End If
            End If
            If field.IsField Then
                ' Fields that cannot be selected are forced to SkipSelect and locked. Any
                ' selectable field that is not selected makes the header box start unchecked.
                If Not field.CanSelect Then
                    field.SkipSelect = True
                    Row.Cells(ColumnSelect.Index).ReadOnly = True
                ElseIf field.SkipSelect Then
                    AllSelected = False
                End If
            End If

            Row.Cells(ColumnSelect.Index).Value = Not field.SkipSelect
            Row.Cells(ColumnParameter.Index).Value = field.TranslatedName
            Row.Cells(ColumnDatatype.Index).Value = field.DisplayDataType
            Row.Cells(ColumnValue.Index).Value = Value
            Row.Cells(ColumnWhere.Index).Value = IsOnRibbon

        Next

        If ColumnSelect.Visible Then AddCheckBoxSelectAll(AllSelected)

        Try
            ' Smaller font for the edit-button column; if creating the font raises
            ' ArgumentException, the default font is kept.
            ColumnEdit.DefaultCellStyle.Font = New Font("Microsoft Sans Serif", 6.75!, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
        Catch ex As ArgumentException
        End Try

        LocalizationManager.Load(Me)
        ' A text file has no object name: its file name is the title.
        Text &= " - " & If(ConnectionInfo.ObjectType.IsText, IO.Path.GetFileName(ConnectionInfo.ObjectCode), ConnectionInfo.TranslatedName)

        ' Widens the form so the value column is at least 200 px: a 150 px column adds 50 px to
        ' the form before it is fitted to the grid.
        If ColumnValue.Width < 200 Then Width += 200 - ColumnValue.Width
        FormService.ResizeFormByDataGridView(Me, TableParameters, 20)

        ' Read once here and used by CellPainting to draw the locked check boxes.
        RenderWithVisualStyles = VisualStyleInformation.IsEnabledByUser
        ColumnEdit.Width = 25

        ' Http, text and non-parameter objects get their own title; otherwise the localized
        ' designer text stays.
        If ConnectionInfo.ObjectType.IsHttp Then
            LabelTitle.Text = LocalizationManager.GetString("Edit http-query parameters")
        ElseIf ConnectionInfo.ObjectType.IsText Then
            LabelTitle.Text = LocalizationManager.GetString("Edit text-query parameters")
        ElseIf Not ConnectionInfo.ObjectType.IsParametersSupported Then
            LabelTitle.Text = LocalizationManager.GetString("Select columns to place them to the Ribbon and to filter the data")
        End If

    End Sub

    ''' <summary>
    ''' When the ribbon column is hidden, the first value cell becomes current.
    ''' </summary>
    Private Sub FormParameters_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' Temporary resolves presence of focus rectangle
        If TableParameters.Rows.Count > 0 AndAlso Not ColumnWhere.Visible Then TableParameters.CurrentCell = TableParameters.Rows(0).Cells(ColumnValue.Index)
    End Sub

    ''' <summary>
    ''' Puts the select-all box at x 5 in the grid header, one pixel higher when visual styles are
    ''' on. Without visual styles it takes the Control color so it matches the classic header.
    ''' </summary>
    Private Sub AddCheckBoxSelectAll(ByVal [checked] As Boolean)
        CheckBoxSelectAll.Size = New Size(16, 16)
        CheckBoxSelectAll.Location = New Point(5, If(VisualStyleInformation.IsEnabledByUser, 3, 4))
        CheckBoxSelectAll.Checked = [checked]
        AddHandler CheckBoxSelectAll.CheckedChanged, AddressOf CheckBoxSelectAll_CheckChanged
        If Not VisualStyleInformation.IsEnabledByUser Then CheckBoxSelectAll.BackColor = SystemColors.Control
        TableParameters.Controls.Add(CheckBoxSelectAll)
    End Sub

    Private Sub CheckBoxSelectAll_CheckChanged(ByVal sender As Object, e As EventArgs)

        Dim Check As Boolean = CType(sender, CheckBox).Checked

        With TableParameters
            For I As Integer = 0 To .RowCount - 1
                ' The select column is addressed by index 0, so it must stay the first column.
                ' Rows whose field cannot be selected keep their state, and EndEdit commits any
                ' pending cell edit.
                If Fields(I).CanSelect Then .Item(0, I).Value = Check
            Next
            .EndEdit()
        End With


    End Sub

    ''' <summary>
    ''' Draws locked check boxes and blanks cells that cannot be used, so they look disabled; the
    ''' rules match those used in Form_Load and CellClick.
    ''' </summary>
    Private Sub TableParameters_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles TableParameters.CellPainting
        ' Display buttons on cell
        If e.RowIndex < 0 Then Exit Sub

        Dim field As DbFieldBaseInfo = Fields(e.RowIndex)

        Select Case e.ColumnIndex

            Case ColumnSelect.Index

                If Not field.CanSelect Then
                    FormService.DrawReadOnlyCheckBox(e, RenderWithVisualStyles, False)
                End If

            Case ColumnWhere.Index

                If Not field.CanOnRibbon Then
                    FormService.DrawReadOnlyCheckBox(e, RenderWithVisualStyles, False)
                ElseIf field.IsField AndAlso field.HasValueQuery Then
                    FormService.DrawReadOnlyCheckBox(e, RenderWithVisualStyles, True)
                ElseIf TableParameters.Rows(e.RowIndex).Cells(e.ColumnIndex).ReadOnly Then
                    FormService.DrawReadOnlyCheckBox(e, RenderWithVisualStyles, False)
                End If

            Case ColumnValue.Index

                ' Read-only or unusable value cells get only their background, which hides the
                ' combo box arrow.
                If Not field.CanOnRibbon _
                    OrElse (e.State And DataGridViewElementStates.ReadOnly) = DataGridViewElementStates.ReadOnly Then
                    e.PaintBackground(e.ClipBounds, True)
                    e.Handled = True
                End If

            Case ColumnEdit.Index
                ' The edit button is hidden for fixed-value fields and for data types not suited
                ' to filtering; CellClick ignores the same cases.
                If field.IsFixedValues OrElse Not field.DataTypeProperties.IsWhereSuitable Then
                    e.PaintBackground(e.ClipBounds, True)
                    e.Handled = True
                End If


        End Select

    End Sub

    ''' <summary>
    ''' An edit-column click opens RunEditForm. A value-column click starts editing at once. The
    ''' list drops for query-backed fields, table fields and values shorter than 50 characters;
    ''' otherwise the caret is set to SelectedText.Length.
    ''' </summary>
    Private Sub TableParameters_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles TableParameters.CellClick

        If e.RowIndex < 0 Then Exit Sub
        Dim table As DataGridView = CType(sender, DataGridView)

        Select Case e.ColumnIndex

            Case ColumnEdit.Index

                If table.IsCurrentCellInEditMode Then Exit Sub
                Dim field As DbFieldBaseInfo = Fields(table.CurrentCell.RowIndex)
                If field.IsFixedValues OrElse Not field.DataTypeProperties.IsWhereSuitable Then Exit Sub
                RunEditForm()

            Case ColumnValue.Index

                If table.IsCurrentCellInEditMode Then Exit Sub
                Dim field As DbFieldBaseInfo = Fields(table.CurrentCell.RowIndex)
                If Not field.CanOnRibbon Then Exit Sub
                table.BeginEdit(True)
                If table.EditingControl Is Nothing Then Exit Sub
                Dim Control As ComboBox = CType(table.EditingControl, ComboBox)
                If field.HasValueQuery OrElse field.IsField OrElse field.CharacterMaxLength < 50 Then
                    Control.DroppedDown = True
                Else
                    Control.SelectionStart = Control.SelectedText.Length
                End If

        End Select

    End Sub

    ''' <summary>
    ''' Rebuilds the editing combo box from the field's ValueNames and selects the current value,
    ''' inserting it when missing. Example: items "", A, B with value C give "", C, A, B with index
    ''' 1; a list whose first item is not blank gets the value at index 0.
    ''' </summary>
    Private Sub TableParameters_EditingControlShowing(sender As Object, e As DataGridViewEditingControlShowingEventArgs) Handles TableParameters.EditingControlShowing

        If CType(sender, DataGridView).CurrentCell.ColumnIndex <> ColumnValue.Index Then Exit Sub
        Dim combo As ComboBox = CType(e.Control, ComboBox)
        If combo Is Nothing Then Exit Sub
        Dim field As DbFieldBaseInfo = Fields(TableParameters.CurrentCell.RowIndex)
        ' DropDown style lets the user type values that are not in the list; fixed-value fields
        ' keep the column's list-only style.
        If Not field.IsFixedValues Then combo.DropDownStyle = ComboBoxStyle.DropDown

        combo.Items.Clear()
        combo.Items.AddRange(field.ValueNames.ToArray)
        Dim value As Object = ConnectionInfo.CommandRibbonValue(field.Name)
        If value IsNot Nothing Then
            Dim Index As Integer = combo.Items.IndexOf(value)
            If Index >= 0 Then
                combo.SelectedIndex = Index
            ElseIf combo.Items.Count = 0 Then
                combo.Items.Add(value)
                combo.SelectedIndex = 0
            ElseIf Not String.IsNullOrEmpty(combo.Items(0).ToString) Then
                combo.Items.Insert(0, value)
                combo.SelectedIndex = 0
            ElseIf combo.Items.Count = 1 Then
                combo.Items.Add(value)
                combo.SelectedIndex = 1
            Else
                combo.Items.Insert(1, value)
                combo.SelectedIndex = 1
            End If
        Else
            combo.SelectedIndex = 0
        End If

        combo.AutoCompleteSource = AutoCompleteSource.ListItems

        ' The grid reuses its editing control, so handlers are removed before being added to avoid
        ' running twice.
        RemoveHandler combo.SelectedIndexChanged, AddressOf ValueComboBox_SelectedIndexChanged
        RemoveHandler combo.Validating, AddressOf ValueComboBox_Validating
        RemoveHandler combo.DropDown, AddressOf ValueComboBox_DropDown

        AddHandler combo.SelectedIndexChanged, AddressOf ValueComboBox_SelectedIndexChanged
        AddHandler combo.Validating, AddressOf ValueComboBox_Validating
        AddHandler combo.DropDown, AddressOf ValueComboBox_DropDown

    End Sub

    ''' <summary>
    ''' Suppresses grid data-error exceptions and only records their context.
    ''' </summary>
    Private Sub TableParameters_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles TableParameters.DataError

        If LastMessage <> e.Context.ToString() Then LastMessage = e.Context.ToString()
        e.ThrowException = False

    End Sub

    ''' <summary>
    ''' Ignored while the list is open, so only the final choice is applied. A non-empty value ticks
    ''' the ribbon box, and other lists are refreshed through UpdateContextValues.
    ''' </summary>
    Private Sub ValueComboBox_SelectedIndexChanged(sender As Object, e As EventArgs)

        Dim combo As ComboBox = CType(sender, ComboBox)
        If combo Is Nothing OrElse combo.DroppedDown Then Exit Sub

        Dim field As DbFieldBaseInfo = Fields(TableParameters.CurrentCell.RowIndex)
        Dim value As String = combo.SelectedItem.ToString()
        If ConnectionInfo.CommandRibbonValue(field.Name) <> value Then
            ConnectionInfo.CommandRibbonValue(field.Name) = value
            If Not String.IsNullOrEmpty(value) Then
                TableParameters.Rows(TableParameters.CurrentCell.RowIndex).Cells(ColumnWhere.Index).Value = True
            End If

            UpdateContextValues(field)
        End If

    End Sub

    ''' <summary>
    ''' Typed text is accepted if it is in the list or CheckCommandRibbonValue accepts it. Otherwise
    ''' a message is shown, the text is selected and e.Cancel keeps focus in the box.
    ''' </summary>
    Private Sub ValueComboBox_Validating(sender As Object, e As CancelEventArgs)

        Dim combo As ComboBox = CType(sender, ComboBox)
        If combo Is Nothing Then Exit Sub
        Dim field As DbFieldBaseInfo = Fields(TableParameters.CurrentCell.RowIndex)
        Dim value As String = combo.Text

        If Not combo.Items.Contains(value) AndAlso Not ConnectionInfo.CheckCommandRibbonValue(field.Name, value) Then
            MsgBox(LocalizationManager.GetString("Enter a valid {0} value", field.DataType), MsgBoxStyle.Exclamation)
            combo.Select(0, combo.Text.Length)
            e.Cancel = True
            Exit Sub
        End If
        ' Added to the column items first so that assigning it to the cell does not raise a
        ' DataError.
        If Not ColumnValue.Items.Contains(value) Then ColumnValue.Items.Add(value)
        TableParameters.CurrentCell.Value = value
        If ConnectionInfo.CommandRibbonValue(field.Name) <> value Then
            ConnectionInfo.CommandRibbonValue(field.Name) = value
            If Not String.IsNullOrEmpty(value) Then
                TableParameters.Rows(TableParameters.CurrentCell.RowIndex).Cells(ColumnWhere.Index).Value = True
            End If
            UpdateContextValues(field)
        End If

    End Sub

    ''' <summary>
    ''' Loads values lazily. A field holding only the empty-key entry is loaded and goes straight to
    ''' refreshing the list. A queued parameter is loaded once and then leaves ValuesToLoad. In any
    ''' other case the list is left as it is.
    ''' </summary>
    Private Sub ValueComboBox_DropDown(sender As Object, e As EventArgs)

        Dim field As DbFieldBaseInfo = Fields(TableParameters.CurrentCell.RowIndex)
        If field.IsField AndAlso field.Values.Count = 1 Then
            If field.Values(0).Key = String.Empty Then
                Me.Cursor = Cursors.WaitCursor
                Try
                    If Not DbLoader.LoadFieldValues(ConnectionInfo, field, False) Then DbLoader.ShowLastMessage()
                Finally
                    Me.Cursor = Cursors.Default
                End Try
                GoTo SkipValuesRefreshing
            End If
        End If
        If ValuesToLoad.Contains(field.Name) Then
            Me.Cursor = Cursors.WaitCursor
            Try
                If Not DbLoader.LoadFieldValues(ConnectionInfo, field, False) Then DbLoader.ShowLastMessage()
            Finally
                Me.Cursor = Cursors.Default
            End Try
            ValuesToLoad.Remove(field.Name)
SkipValuesRefreshing:
            ' Rebuilds the items, keeping the selected item or typed text if it is still present,
            ' or falling back to index 0.
            Dim combo As ComboBox = CType(sender, ComboBox)

            Dim value As Object = combo.SelectedItem
            If value Is Nothing Then value = combo.Text
            combo.Items.Clear()
            combo.Items.AddRange(field.ValueNames.ToArray)
            If value IsNot Nothing Then
                Dim Index As Integer = combo.Items.IndexOf(value)
                If Index >= 0 Then
                    combo.SelectedIndex = Index
                Else
                    combo.SelectedIndex = 0
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Runs only when the object has context value queries. It reloads all lists with context
    ''' applied, then re-checks every other row, so a changed value can narrow the lists of the
    ''' others. The changed field itself is skipped.
    ''' </summary>
    Private Sub UpdateContextValues(ByVal field As DbFieldBaseInfo)

        If ConnectionInfo.HasContextValueQueries Then

            Me.Cursor = Cursors.WaitCursor
            Try
                DbLoader.LoadValues(ConnectionInfo, True)
                For I As Integer = 0 To Fields.Count - 1
                    If Fields(I) IsNot field Then UpdateFieldValues(Fields(I), I)
                Next I
            Finally
                Me.Cursor = Cursors.Default
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Keeps the row's value if it is still in the new list (case-insensitive). Otherwise it picks
    ''' a replacement: from a two-entry list, the entry that is not blank; from other lists, the
    ''' first. For example, "" and North with old value South gives North. Fields without a value
    ''' query are left untouched.
    ''' </summary>
    Private Sub UpdateFieldValues(ByVal field As DbFieldBaseInfo, ByVal rowIndex As Integer)
        Dim value As String

        If field.HasValueQuery Then

            value = CType(TableParameters.Rows(rowIndex).Cells(ColumnValue.Index).Value, String)
            If value Is Nothing Then value = String.Empty
            Dim Values As IList(Of KeyValuePair(Of String, Object)) = field.Values
            For I As Integer = 0 To Values.Count - 1
                If String.Equals(Values(I).Key, value, StringComparison.OrdinalIgnoreCase) Then Exit Sub
            Next

            If Values.Count = 2 Then
                If String.IsNullOrEmpty(Values(0).Key) Then
                    value = Values(1).Key
                Else
                    value = Values(0).Key
                End If
            Else
                value = Values(0).Key
            End If

            If Not ColumnValue.Items.Contains(value) Then ColumnValue.Items.Add(value)
            TableParameters.Rows(rowIndex).Cells(ColumnValue.Index).Value = value
            ConnectionInfo.CommandRibbonValue(field.Name) = value

        End If
        Exit Sub

    End Sub


    ''' <summary>
    ''' Opens the list editor with the non-blank value names plus the current value. On OK the
    ''' field's list is rebuilt: a leading empty entry first, then each item trimmed and
    ''' deduplicated with case-sensitive matching.
    ''' </summary>
    Private Sub RunEditForm()
        Dim field As DbFieldBaseInfo = Fields(TableParameters.CurrentCell.RowIndex)
        If field.IsFixedValues Then Exit Sub

        Dim IllegalCastCount As Integer = 0
        Using Form As New FormParameterEditor()
            Form.ParameterName = field.TranslatedName
            Form.ExcelDataType = field.ExcelDataType
            Form.Items = field.ValueNames.OfType(Of String)().Where(Function (s) Trim(s).Length > 0).ToList
            Dim CurrentValue As String = CStr(TableParameters.CurrentRow.Cells(ColumnValue.Index).Value)
            If Not String.IsNullOrEmpty(CurrentValue) AndAlso Not Form.Items.Contains(CurrentValue) Then Form.Items.Add(CurrentValue)
            If Form.ShowDialog <> System.Windows.Forms.DialogResult.OK Then Exit Sub

            ' update values
            Dim Values As List(Of KeyValuePair(Of String, Object)) = New List(Of KeyValuePair(Of String, Object))
            Values.Add(New KeyValuePair(Of String, Object)(String.Empty, Nothing))

            ' fill values
            Dim ValuesSet As HashSet(Of String) = New HashSet(Of String)()
            ValuesSet.Add(String.Empty)
            For Each Value As String In Form.Items
                Value = Value.Trim()
                If ValuesSet.Contains(Value) Then Continue For
                ValuesSet.Add(Value)
                Try

                    ' An item whose conversion throws InvalidCastException is dropped and counted.
                    ' Its trimmed text stays in ValuesSet, so later duplicates of it are skipped
                    ' as well.
                    Dim ExcelValue As Object = DbSqlHelper.RibbonValueToExcelValue(Value, field.ExcelDataType)
                    Values.Add(New KeyValuePair(Of String, Object)(Value, ExcelValue))

                Catch exIe As InvalidCastException
                    IllegalCastCount += 1
                End Try
            Next
            field.SetValues(Values)
            ' If the current value is no longer in the set, the cell and the command value are
            ' cleared and dependent lists are refreshed.
            If Not ValuesSet.Contains(CurrentValue) Then
                TableParameters.CurrentRow.Cells(ColumnValue.Index).Value = String.Empty
                ConnectionInfo.CommandRibbonValue(field.Name) = String.Empty
                UpdateContextValues(field)
            End If

        End Using
        ' Reports how many items were dropped; for example, 2 failed conversions give one message
        ' with the count 2.
        If IllegalCastCount > 0 Then MsgBox(LocalizationManager.GetString("{0} non-{1} values have been removed from the list.", IllegalCastCount, field.DataType), MsgBoxStyle.Information)

    End Sub

    Private Sub ButtonCancel_Click(sender As Object, e As EventArgs) Handles ButtonCancel.Click
        ' Only discards loaded lists; the working copy is never written back.
        CancelLoadedValues()
        Me.Close()
    End Sub

    Private Sub ButtonOK_Click(sender As Object, e As EventArgs) Handles ButtonOK.Click
        ' Writes the grid to BaseConnectionInfo before closing.
        UpdateCommandParameters()
        Me.Close()
    End Sub

    Private Sub Form_HelpButtonClicked(ByVal sender As Object, ByVal e As CancelEventArgs) Handles Me.HelpButtonClicked
        AppHelp.ShowHelp(Nothing, HelpNavigator.TopicId, TopicId)
        ' Cancelling stops the title-bar button from entering the standard context-help mode.
        e.Cancel = True
    End Sub

    Private Sub Form_HelpRequested(ByVal sender As Object, ByVal hlpevent As HelpEventArgs) Handles Me.HelpRequested
        AppHelp.ShowHelp(Nothing, HelpNavigator.TopicId, TopicId)
        ' Marking the event handled stops it from reaching parent controls.
        hlpevent.Handled = True
    End Sub

    Private Sub ButtonHelp_Click(sender As Object, e As EventArgs) Handles ButtonHelp.Click
        AppHelp.ShowHelp(Nothing, HelpNavigator.TopicId, TopicId)
    End Sub

End Class
End Namespace
