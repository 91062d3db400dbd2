Imports System.Globalization
Imports Galtario.Data
Imports Excel = Microsoft.Office.Interop.Excel

Namespace SaveToDB
''' <summary>
''' Panou pentru editarea textului asociat celulei active în Excel.
''' </summary>
Public Class TaskPartCellEditor

    ''' <summary>
    ''' Obiect Application care este folosit pentru interactiunea cu documentul curent.
    ''' </summary>
    Friend Property Application As Excel.Application

    ''' <summary>
    ''' Numărul de spații care înlocuiesc un tab în textul celulei
    ''' </summary>
    Friend Shared Property TabSize As Integer = 4

    ''' <summary>
    ''' Conținutul nu mai este valabil după schimbarea selecției active. 
    ''' </summary>
    Public Overrides Sub Clear()

    End Sub

    Private Sub TaskPartCellEditor_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ToolStrip1.Renderer = New ToolStripRenderer
        ToolStrip1.ClickThrough = True 'Trebuie lasat ToolStrip baza incarcata inainte de a fi setata posiblitatea de interactiune fara a seta focus-ul 

        ' Citesc configurarea fonturilor
        SetFonts()
        'Citesc configurarea tab-urilor
        Galtario.WinAPI.NativeMethods.SetTabStops(EditBox.Handle, TabSize)
        EditBox.Invalidate()
        EditBox.Refresh()
    End Sub

    ''' <summary>
    ''' Citește din registry font-ul folosit în editor, și îl înscrie în listele corespunzătoare.
    ''' </summary>
    Private Sub SetFonts()
        Dim name As String = AppReg.DbRegistry.CellEditorFontName
        Dim size As Single = AppReg.DbRegistry.CellEditorFontSize
        ' The editor font is replaced only if a name or a positive size is stored; otherwise the
        ' designer font stays and the lists just show it.
        Dim FontDefined As Boolean = Not String.IsNullOrEmpty(name) OrElse (size > 0.0)

        ' Se populează lista derulantă care conține numele fonturilor cu cele disponibile la moment în sistem
        For Each fld As FontFamily In FontFamily.Families
            ToolStripComboBoxFontName.Items.Add(fld.Name)
        Next
        ' Fall back to the current font when the name is empty or not installed.
        If String.IsNullOrEmpty(name) OrElse
           ToolStripComboBoxFontName.Items.IndexOf(name) < 0 Then
            name = EditBox.Font.Name
        End If

        ' Se verifică să fie inclus font size-ul curent între valorile disponibile și se selectează valoarea corespunzătoare din listă
        If size = 0.0 Then
            size = EditBox.Font.Size
        End If
        If FontDefined Then
            Try
                EditBox.Font = New Font(name, size)
            Catch ex As Exception
                ' Fontul salvat nu poate fi construit; listele arată fontul curent.
                name = EditBox.Font.Name
                size = EditBox.Font.Size
            End Try
        End If
        ' Keep the size list ascending: insert before the first larger entry, or append. For
        ' example, 13 goes before "14", and 22 goes at the end.
        If ToolStripComboBoxFontSize.Items.IndexOf(size.ToString("G", CultureInfo.InvariantCulture)) < 0 Then
            Dim NotAdd As Boolean = False
            For i As Integer = 0 To ToolStripComboBoxFontSize.Items.Count - 1
                If Single.Parse(CStr(ToolStripComboBoxFontSize.Items(i)), NumberStyles.Number, CultureInfo.InvariantCulture) > size Then
                    ToolStripComboBoxFontSize.Items.Insert(i, size.ToString("G", CultureInfo.InvariantCulture))
                    NotAdd = True
                    Exit For
                End If
            Next i
            If Not NotAdd Then
                ToolStripComboBoxFontSize.Items.Add(size.ToString("G", CultureInfo.InvariantCulture))
            End If
        End If

        ToolStripComboBoxFontName.SelectedItem = name
        ToolStripComboBoxFontSize.SelectedItem = size.ToString("G", CultureInfo.InvariantCulture)

    End Sub

    ''' <summary>
    ''' Încarcă în editor textul unei celule.
    ''' </summary>
    ''' <param name="text"></param>
    Public Sub SetText(ByVal text As String)
        ' Clear the text and the undo history before loading, so Undo cannot bring back another
        ' cell's text.
        EditBox.Text = Nothing
        EditBox.ClearUndo2()
        EditBox.Text = CellTextToEditBox(text)
        ' Reset after assigning Text, because the assignment raises TextChanged and CheckButtons
        ' may already have set the flag.
        InitialValueChanged = False
    End Sub

    ''' <summary>
    ''' Pregătește textul unei celule provenit din Excel pentru afișare în editor.
    ''' </summary>
    ''' <param name="text">Textul ce provine din celula Excel.</param>
    ''' <returns></returns>
    Friend Shared Function CellTextToEditBox(ByVal text As String) As String
        If String.IsNullOrEmpty(text) Then
            Return text
        Else
            ' Collapse CRLF to LF first, then expand every LF to CRLF, so existing CRLF pairs are
            ' not doubled. Then each run of TabSize spaces becomes a tab: with TabSize 4, eight
            ' spaces give two tabs and five spaces give a tab plus a space.
            Return text.Replace(vbCrLf, vbLf). _
                        Replace(vbLf, vbCrLf). _
                        Replace(New String(" "c, TabSize), vbTab)
        End If
    End Function

    ''' <summary>
    ''' Pregătește textul incarcat int editor pentru pachetul in celula curenta.
    ''' </summary>
    ''' <param name="text">Textul editorului.</param>
    ''' <returns></returns>
    Friend Shared Function EditBoxToCellText(ByVal text As String) As String
        If String.IsNullOrEmpty(text) Then
            Return text
        Else
            ' Reverses CellTextToEditBox: CRLF goes back to LF, and each tab becomes TabSize
            ' spaces.
            Return text.Replace(vbCrLf, vbLf). _
                    Replace(vbTab, New String(" "c, TabSize))
        End If
    End Function

    ''' <summary>
    ''' Starea toolbar-ului în care se afișează comenzile aplicabile textului curent
    ''' </summary>
    Private Sub CheckButtons()
        ' Clipboard access can throw when the clipboard is unavailable, so that case counts as no
        ' text.
        Try
            PasteToolStripButton.Enabled = My.Computer.Clipboard.ContainsText
        Catch ex As Exception
            PasteToolStripButton.Enabled = False
        End Try
        CutToolStripButton.Enabled = (EditBox.SelectionLength > 0)
        ' Copy, like Cut, needs a non-empty selection.
        CopyToolStripButton.Enabled = CutToolStripButton.Enabled
        UndoToolStripButton.Enabled = EditBox.CanUndo2
        ' The flag stays set once any change can be undone. Undoing back to the start does not
        ' clear it; only SetText does.
        InitialValueChanged = InitialValueChanged OrElse UndoToolStripButton.Enabled
        SaveToolStripButton.Enabled = InitialValueChanged
    End Sub

    ''' <summary>
    ''' Variabilă care marchează necesitatea salvării conținutului editorului în celulă
    ''' </summary>
    Dim InitialValueChanged As Boolean

    Private Sub SaveToolStripButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SaveToolStripButton.Click
        ' Writes to whichever cell is active when Save is clicked.
        Galtario.ExcelCore.ExcelFunctions.InsertCellValue(Application.ActiveCell, EditBoxToCellText(EditBox.Text))
        CheckButtons()
    End Sub

    Private Sub CutToolStripButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles CutToolStripButton.Click
        EditBox.Cut()
        CheckButtons()
    End Sub

    Private Sub CopyToolStripButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles CopyToolStripButton.Click
        EditBox.Copy()
        CheckButtons()
    End Sub

    Private Sub PasteToolStripButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles PasteToolStripButton.Click
        EditBox.Paste()
        CheckButtons()
    End Sub

    Private Sub UndoToolStripButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles UndoToolStripButton.Click
        EditBox.Undo2()
        CheckButtons()
    End Sub

    Private Sub EditBox_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles EditBox.TextChanged
        CheckButtons()
    End Sub

    Private Sub EditBox_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles EditBox.KeyUp
        CheckButtons()
    End Sub

    Private Sub EditBox_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles EditBox.MouseUp
        CheckButtons()
    End Sub

    Private Sub ToolStripButtonSelectAll_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ToolStripButtonSelectAll.Click
        ' Focus first, so the selection is shown in the box.
        EditBox.Focus()
        EditBox.SelectAll()
    End Sub

    Private Sub ToolStripComboBoxFontName_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ToolStripComboBoxFontName.SelectedIndexChanged
        Dim newValue As String = CStr(ToolStripComboBoxFontName.SelectedItem)
        ' Assigning SelectedItem in SetFonts raises this event; the comparison skips the registry
        ' write and font rebuild when nothing changed.
        If AppReg.DbRegistry.CellEditorFontName <> newValue Then
            AppReg.DbRegistry.CellEditorFontName = newValue
            EditBox.Font = New Font(newValue, EditBox.Font.Size)
        End If
    End Sub

    Private Sub ToolStripComboBoxFontSize_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ToolStripComboBoxFontSize.SelectedIndexChanged
        Dim newValue As Single = Single.Parse(CStr(ToolStripComboBoxFontSize.SelectedItem),
                                      NumberStyles.Number, CultureInfo.InvariantCulture)
        If AppReg.DbRegistry.CellEditorFontSize <> newValue Then
            AppReg.DbRegistry.CellEditorFontSize = newValue
            EditBox.Font = New Font(EditBox.Font.FontFamily, newValue)
        End If
    End Sub
End Class
End Namespace
