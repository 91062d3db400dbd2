' Shows a filterable list of values that the user picks from and writes into the active Excel
' cell. SetItem binds a list and records the cell's starting value, and typing in the list or the
' filter box narrows the shown items through UpdateList. UpdateButtons enables Save only when the
' selection differs from that starting value. Double-click, Save and Enter each send F1, wait, and
' then write the list text into Application.ActiveCell, so Application must be set first. The font
' name and size are read from AppReg.DbRegistry and written back to it.
Imports Microsoft.Office.Interop
Imports Galtario.WinAPI
Imports System.ComponentModel
Imports Galtario.Core

Namespace SaveToDB
Public Class TaskPartListEditor
    Inherits TaskPartBase

    Friend Property Application As Excel.Application

    ''' <summary>
    ''' The text passed to SetItem. Escape restores it, UpdateButtons disables Save while it is
    ''' selected, UpdateList keeps it visible under any filter, and Save replaces it.
    ''' </summary>
    Private InitialValue As String

    ''' <summary>
    ''' Compared together with Items in SetItem to decide whether the list has to be rebound.
    ''' </summary>
    Private CurrentFormula As String
    ''' <summary>
    ''' Reused for every filter change and bound as the DataSource while the filter text is
    ''' non-empty.
    ''' </summary>
    Private FilteredItems As New BindingList(Of String)
    Private _Items As BindingList(Of Object)
    Public ReadOnly Property Items As BindingList(Of Object)
        Get
            Return _Items
        End Get
    End Property
    Public Sub SetItem(ByVal text As String, ByVal formula As String, ByVal values As BindingList(Of Object))
        ' Object.Equals on BindingList compares references, so passing the same list with the same
        ' formula keeps the current filter text. A new list or formula rebinds the list and clears
        ' the filter.
        If String.Equals(formula, CurrentFormula) = False OrElse Object.Equals(Items, values) = False Then
            CurrentFormula = formula
            _Items = values

            ListBox1.DataSource = Items
            ToolStripTextBoxFilter.Text = Nothing

        End If

        ' Null becomes "" so that InitialValue always holds a string for the comparisons in
        ' UpdateButtons and UpdateList.
        If text Is Nothing Then
            text = ""
        End If
        InitialValue = text
        ' Assigning Text selects the matching item. If nothing matches, the check below clears any
        ' leftover selection.
        ListBox1.Text = text
        If ListBox1.Text <> text Then ' Can be disabled by UseTabStops
            ListBox1.ClearSelected()
        End If
    End Sub
    ''' <summary>
    ''' With CurrentFormula and _Items reset, the next SetItem always rebinds, even when it is given
    ''' the same arguments.
    ''' </summary>
    Public Overrides Sub Clear()
        _Items = Nothing
        ListBox1.DataSource = Nothing
        CurrentFormula = Nothing
        ToolStripTextBoxFilter.Text = Nothing
    End Sub

    Private Sub TaskPartListEditor_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ToolStrip1.Renderer = New ToolStripRenderer()

        ToolStrip1.ClickThrough = True
        ToolStrip1.NextTabControl = Me.ListBox1
        ToolStrip1.PrevTabControl = Me.ListBox1

        SetFonts()

        Dim searchstring = LocalizationManager.GetString("Search")
        ' Sends the localized search string to the filter box's native handle as a window message.
        NativeMethods.SendMessage(Me.ToolStripTextBoxFilter.Control.Handle, &H1501, System.IntPtr.Zero, searchstring)

        ' Binds the full Items list, or nothing if SetItem has not been called yet.
        UpdateList(Nothing)
    End Sub

    Private Sub SetFonts()
        Dim fontname = AppReg.DbRegistry.ListEditorFontName
        Dim fontsize = AppReg.DbRegistry.ListEditorFontSize
        ' This is computed before the fallbacks below, so a font is applied only when the registry
        ' holds a name or a positive size.
        Dim userDefinedFont = Not String.IsNullOrEmpty(fontname) OrElse fontsize > 0

        For Each family In System.Drawing.FontFamily.Families
            ToolStripComboBoxFontName.Items.Add(family.Name)
        Next
        ' An empty stored name, or one that is not an installed family, falls back to the list's
        ' current font.
        If String.IsNullOrEmpty(fontname) OrElse ToolStripComboBoxFontName.Items.IndexOf(fontname) < 0 Then
            fontname = ListBox1.Font.Name
        End If

        If fontsize = 0 Then
            fontsize = ListBox1.Font.Size
        End If
        ' A size missing from the list is inserted before the first larger entry. For example,
        ' with 8, 10 and 12 and a size of 11, the loop stops at 12 and the list becomes 8, 10, 11,
        ' 12. A size larger than every entry is appended.
        If ToolStripComboBoxFontSize.Items.IndexOf(fontsize.ToString("G", System.Globalization.CultureInfo.InvariantCulture)) < 0 Then
            Dim added = False
            For i = 0 To ToolStripComboBoxFontSize.Items.Count - 1
                If Single.Parse(ToolStripComboBoxFontSize.Items(i), Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture) > fontsize Then
                    ToolStripComboBoxFontSize.Items.Insert(i, fontsize.ToString("G", System.Globalization.CultureInfo.InvariantCulture))
                    added = True
                    Exit For
                End If
            Next
            If Not added Then
                ToolStripComboBoxFontSize.Items.Add(fontsize.ToString("G", System.Globalization.CultureInfo.InvariantCulture))
            End If
        End If
        If userDefinedFont Then
            ' If creating the font fails, the error is ignored and the list keeps its current
            ' font.
            Try
                ListBox1.Font = New Drawing.Font(fontname, fontsize)
            Catch ex As Exception

            End Try
        End If

        ToolStripComboBoxFontName.SelectedItem = (fontname)
        ToolStripComboBoxFontSize.SelectedItem = (fontsize.ToString("G", System.Globalization.CultureInfo.InvariantCulture))

        ' The handlers are attached only after the initial selection, so that selection does not
        ' write back to the registry. Removing them first prevents a double subscription if this
        ' runs again.
        RemoveHandler ToolStripComboBoxFontName.SelectedIndexChanged, AddressOf ToolStripComboBoxFontName_SelectedIndexChanged
        AddHandler ToolStripComboBoxFontName.SelectedIndexChanged, AddressOf ToolStripComboBoxFontName_SelectedIndexChanged
        RemoveHandler ToolStripComboBoxFontSize.SelectedIndexChanged, AddressOf ToolStripComboBoxFontSize_SelectedIndexChanged
        AddHandler ToolStripComboBoxFontSize.SelectedIndexChanged, AddressOf ToolStripComboBoxFontSize_SelectedIndexChanged
    End Sub

    Private Sub UpdateButtons()
        If ListBox1.Items.Count = 0 Then
            SaveToolStripButton.Enabled = False
        ElseIf String.Equals(CType(ListBox1.SelectedItem, String), InitialValue) Then
            SaveToolStripButton.Enabled = False
        Else
            SaveToolStripButton.Enabled = True
        End If
    End Sub

    Private Sub ListBox1_MouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ListBox1.MouseDoubleClick
        SendKeys.SendWait("{F1}")
        Galtario.ExcelCore.ExcelFunctions.InsertCellValue(Application.ActiveCell, ListBox1.Text)
    End Sub

    Private Sub SaveToolStripButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SaveToolStripButton.Click
        'Store changes
        SendKeys.SendWait("{F1}")
        Galtario.ExcelCore.ExcelFunctions.InsertCellValue(Application.ActiveCell, ListBox1.Text)
        InitialValue = ListBox1.Text
        UpdateButtons()
    End Sub

    ''' <summary>
    ''' Up and Down in the filter box move the list selection, staying within its bounds, so the
    ''' user can pick while typing.
    ''' </summary>
    Private Sub ToolStripTextBoxFilter_KeyUp(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles ToolStripTextBoxFilter.KeyUp
        Select Case e.KeyData
            Case Keys.Down
                If ListBox1.SelectedIndex < ListBox1.Items.Count - 1 Then
                    ListBox1.SelectedIndex = ListBox1.SelectedIndex + 1
                End If

                e.Handled = True

            Case Keys.Up
                If ListBox1.SelectedIndex > 0 Then
                    ListBox1.SelectedIndex = ListBox1.SelectedIndex - 1
                End If

                e.Handled = True

        End Select
    End Sub

    Private Sub TextBoxFilter_TextChanged(sender As Object, e As System.EventArgs) Handles ToolStripTextBoxFilter.TextChanged
        UpdateList(ToolStripTextBoxFilter.Text)
        UpdateButtons()
    End Sub

    Private Sub ListBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles ListBox1.KeyPress
        ' Backspace trims the filter's last character. Any other printable character is appended
        ' to the filter, and the TextChanged handler then refilters the list. Backspace on an
        ' empty filter falls through to the list.
        If e.KeyChar = ChrW(8) Then
            If String.IsNullOrEmpty(ToolStripTextBoxFilter.Text) = False Then
                ToolStripTextBoxFilter.Text = ToolStripTextBoxFilter.Text.Remove(ToolStripTextBoxFilter.Text.Length - 1)
                e.Handled = True
            End If
        ElseIf Char.IsControl(e.KeyChar) = False Then
            ToolStripTextBoxFilter.Text = ToolStripTextBoxFilter.Text & e.KeyChar
            e.Handled = True
        End If
    End Sub

    Private Sub ListBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListBox1.SelectedIndexChanged
        UpdateButtons()
    End Sub

    Private Sub UpdateList(ByVal searchString As String)
        ' The selected text is saved before rebinding and restored afterwards.
        Dim selectedText As String = ListBox1.SelectedItem
        If String.IsNullOrEmpty(searchString) OrElse Items Is Nothing Then
            ListBox1.BeginUpdate()
            ListBox1.DataSource = Items
            ListBox1.EndUpdate()
            ListBox1.SelectedItem = selectedText
        Else
            ListBox1.BeginUpdate()

            FilteredItems.Clear()
            ' The For Each casts every item to String. The match is a case-insensitive substring
            ' test in the current culture, and InitialValue is kept under any filter. For example,
            ' the filter "ab" keeps "Cab" and also keeps the starting value "X".
            For Each item As String In Items
                If item.LastIndexOf(searchString, StringComparison.CurrentCultureIgnoreCase) >= 0 OrElse String.Equals(item, InitialValue, StringComparison.Ordinal) Then
                    FilteredItems.Add(item)
                End If
            Next
            ListBox1.DataSource = FilteredItems

            ListBox1.EndUpdate()
            ListBox1.SelectedItem = selectedText
        End If
    End Sub

    ''' <summary>
    ''' Escape and Enter are handled whatever control has focus, and returning True stops any
    ''' further processing of the key. Tab and Shift+Tab are redirected only while the list has
    ''' focus.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        If keyData = Keys.Tab AndAlso ListBox1.Focused Then
            ToolStripTextBoxFilter.Focus()
            Return True
        ElseIf keyData = (Keys.Tab Or Keys.Shift) AndAlso ListBox1.Focused Then
            ToolStripComboBoxFontSize.Focus()
            Return True
        ElseIf keyData = Keys.Escape Then
            ' Forget about changes
            ListBox1.Text = InitialValue
            ' Send does not wait here, whereas Enter uses SendWait before writing to the cell.
            SendKeys.Send("{F1}")
            Return True
        ElseIf keyData = Keys.Enter Then
            ' Apply changes
            SendKeys.SendWait("{F1}")
            Galtario.ExcelCore.ExcelFunctions.InsertCellValue(Application.ActiveCell, ListBox1.Text)
            Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Private Sub ToolStripComboBoxFontName_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim fontName As String = ToolStripComboBoxFontName.SelectedItem
        ' The registry and the font are updated only when the value actually changes, and the
        ' current size is kept.
        If AppReg.DbRegistry.ListEditorFontName <> fontName Then
            AppReg.DbRegistry.ListEditorFontName = fontName
            ListBox1.Font = New Drawing.Font(fontName, ListBox1.Font.Size)
        End If
    End Sub

    Private Sub ToolStripComboBoxFontSize_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' The size is parsed with the invariant culture, matching the strings that SetFonts
        ' formats. A size change keeps the current font family.
        Dim fontSize As Single = Single.Parse(ToolStripComboBoxFontSize.SelectedItem, Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture)
        If AppReg.DbRegistry.ListEditorFontSize <> fontSize Then
            AppReg.DbRegistry.ListEditorFontSize = fontSize
            ListBox1.Font = New Drawing.Font(ListBox1.Font.FontFamily, fontSize)
        End If
    End Sub

End Class
End Namespace
