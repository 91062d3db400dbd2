' Shows a DataTable in a grid, either as normal columns or as a two-column field/value list, and
' lets the user set number format and alignment from a right-click menu. Setting Data decides
' whether to transpose, then binds the grid while width-change tracking is suppressed. The menu
' handlers change a column's default style, or in transposed mode the value cell's own style, and
' then call SaveColumns to copy the layout into Info.Columns. RestoreColumns puts saved entries
' back by column name, then RestoreTransposedColumns does the same by the field name in each row.
' IsTransposed is set by Data and read by saving, restoring and every menu handler.
#Region "Imports clauses"
Imports Galtario.Core
Imports System.Windows.Forms
Imports System.Reflection
Imports System.Data
Imports System.Drawing

#End Region

Namespace SaveToDB
Public Class TaskPartTable
    Inherits TaskPartBase

#Region "Variables declaration"
    ''' <summary>
    ''' Header texts for the two columns of a transposed table. They are loaded from localization on
    ''' the first transpose and kept after that.
    ''' </summary>
    Private FieldColumnName As String
    Private ValueColumnName As String

#End Region

#Region "Constructors"

    Public Sub New()

        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().

    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Read only when Data is assigned, so changing it does not re-lay out a table that is already
    ''' shown.
    ''' </summary>
    Private _TransposeMode As Galtario.Core.FormGrid.ShowDataMode = FormGrid.ShowDataMode.No
    Public Property TransposeMode() As Galtario.Core.FormGrid.ShowDataMode
        Get
            Return _TransposeMode
        End Get
        Set(ByVal value As Galtario.Core.FormGrid.ShowDataMode)
            _TransposeMode = value
        End Set
    End Property

    ''' <summary>
    ''' Whether the bound table was shown transposed. Its previous value also decides the Auto case
    ''' when a new table has no rows.
    ''' </summary>
    Private IsTransposed As Boolean = False

    ''' <summary>
    ''' The getter casts the grid's data source. When transposed, it returns the two-column table
    ''' built by TransposeDataTable, not the table that was assigned.
    ''' </summary>
    Friend Property Data() As System.Data.DataTable
        Get
            Return DirectCast(Table.DataSource, DataTable)
        End Get
        Set(ByVal value As DataTable)
            Dim previousData As Boolean

            If value Is Nothing Then
                Table.DataSource = Nothing
            Else
                ' Transposed when the mode is Yes, or when it is Auto and the table has exactly
                ' one row. With Auto and no rows, it is transposed only if the previous table was.
                ' Example: Auto with 1 row gives True; Auto with 3 rows gives False; Auto with 0
                ' rows keeps the earlier choice, so an emptied single-record view stays a field
                ' list.
                IsTransposed = ( _
                    TransposeMode = FormGrid.ShowDataMode.Yes OrElse _
                    (TransposeMode = FormGrid.ShowDataMode.Auto AndAlso _
                        (value.Rows.Count = 1 OrElse (value.Rows.Count = 0 AndAlso IsTransposed))))

                ' Rebinding regenerates columns and raises ColumnWidthChanged. The flag keeps
                ' those events from marking Info as changed.
                IgnoreColumnWidthChanged = True
                If IsTransposed Then
                    Table.DataSource = TransposeDataTable(value)
                Else
                    ' Numeric columns get right alignment by default only on the first bind, and
                    ' only when Info holds no saved columns, so a restored layout is not
                    ' overridden.
                    previousData = Not Table.DataSource Is Nothing
                    Table.DataSource = value
                    If Not previousData AndAlso Info.Columns.Count = 0 Then
                        For Each column As DataColumn In value.Columns
                            Select Case column.DataType.ToString
                                Case "System.Decimal", "System.Double", "System.Int16", "System.Int32", "System.Int64", "System.Byte"
                                    Table.Columns(column.ColumnName).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                            End Select
                        Next
                    End If
                End If
                IgnoreColumnWidthChanged = False

                ' Leaves no highlighted cell after rebinding.
                Table.ClearSelection()
                Table.CurrentCell = Nothing
            End If

        End Set
    End Property

    ''' <summary>
    ''' Builds one row per source column, holding the column name and that column's value from the
    ''' first source row. Any further source rows are ignored.
    ''' </summary>
    Private Function TransposeDataTable(ByVal dt As DataTable) As DataTable
        Dim datRet As DataTable = Nothing

        ' Localized headers are fetched only once. Any "ColumnName_" text in a returned string is
        ' removed, so a result that just echoes its key becomes "Field" or "Value".
        If String.IsNullOrEmpty(FieldColumnName) Then
            FieldColumnName = LocalizationManager.GetString("ColumnName_Field").Replace("ColumnName_", "")
            ValueColumnName = LocalizationManager.GetString("ColumnName_Value").Replace("ColumnName_", "")
        End If

        Try
            datRet = New DataTable()
            datRet.Locale = dt.Locale
            datRet.BeginLoadData()

            If datRet.Columns.Count = 0 Then
                ' Both columns are typed Object, so names, date text and raw values of any type
                ' can share the value column.
                datRet.Columns.Add(New DataColumn(FieldColumnName, GetType(System.Object)))
                datRet.Columns.Add(New DataColumn(ValueColumnName, GetType(System.Object)))
            Else
                datRet.Rows.Clear()
            End If

            ' Si no hay datos ponemos una única fila con los nombres de columnas y valores vacío
            If dt.Rows.Count = 0 Then
                For Each column As DataColumn In dt.Columns
                    datRet.Rows.Add(column.ColumnName, Nothing)
                Next
            Else
                For Each column As DataColumn In dt.Columns
                    Dim value As Object = dt.Rows(0)(column.Ordinal)

                    ' Formatear los valores de tipo fecha
                    If TypeOf value Is Date Then
                        ' Dates at midnight become short date text, and dates whose date part is
                        ' Date.MinValue become short time text. Any other DateTime is kept as a
                        ' DateTime.
                        Dim dateValue As DateTime = CType(value, DateTime)

                        ' Si sólo tiene valor la parte de la fecha, devolver sólo la fecha
                        If dateValue = dateValue.Date Then
                            value = dateValue.ToShortDateString()

                        ElseIf dateValue.Date = Date.MinValue Then
                            ' Si sólo tiene valor la parte de la hora, devolver sólo la hora
                            value = dateValue.ToShortTimeString()
                        End If
                    End If

                    datRet.Rows.Add(column.ColumnName, value)
                Next
            End If

            datRet.EndLoadData()
            ' Clearing datRet before returning means the Finally block disposes the table only
            ' when an exception stops it part way. On success the caller owns the returned table.
            Dim datAux As DataTable = datRet

            datRet = Nothing
            Return datAux

        Finally
            If Not datRet Is Nothing Then datRet.Dispose()
        End Try

    End Function

#End Region

#Region "TaskPane Methods"

    ''' <summary>
    ''' Empties the bound table in place. When transposed, this clears the field/value table, not
    ''' the source table.
    ''' </summary>
    Public Overrides Sub Clear()
        Dim dataTable As DataTable = Data

        If Not dataTable Is Nothing Then
            dataTable.Rows.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Sizes the pane for at most 10 visible rows and never smaller than 200 by 200 pixels.
    ''' </summary>
    Public Overrides Function GetPreferredSize(ByVal proposedSize As Size) As Size

        Dim preferedSize As Size = GetPreferredTableSize(Table, 10)

        If preferedSize.Width < 200 Then preferedSize.Width = 200
        If preferedSize.Height < 200 Then preferedSize.Height = 200

        Return preferedSize

    End Function

    ''' <summary>
    ''' Height starts from the grid's preferred height. Above maxRows, it subtracts the excess rows,
    ''' each measured as the first row's height plus its divider, and reserves 15 for a vertical
    ''' scroll bar. Example: 25 rows at 22 pixels with maxRows 10 subtracts 15 × 22 = 330. Width
    ''' adds a 5-pixel margin to the sum of each visible column's all-cells preferred width, raised
    ''' to its MinimumWidth where smaller.
    ''' </summary>
    Friend Shared Function GetPreferredTableSize(ByVal table As DataGridView, ByVal maxRows As Integer) As Drawing.Size
        Dim preferredHeight As Integer = table.PreferredSize.Height
        Dim preferredWidth As Integer = 5 ' Margin

        ' A maxRows of zero or less turns the row cap off.
        If maxRows > 0 AndAlso table.RowCount > maxRows Then
            preferredHeight -= (table.RowCount - maxRows) * (table.Rows(0).Height + table.Rows(0).DividerHeight)
            preferredWidth += 15 ' La barra de scroll vertical
        End If

        For Each column As DataGridViewColumn In table.Columns
            If column.Visible Then
                Dim columnWidth As Integer = column.GetPreferredWidth(DataGridViewAutoSizeColumnMode.AllCells, True)
                If columnWidth < column.MinimumWidth Then columnWidth = column.MinimumWidth
                preferredWidth += columnWidth
            End If
        Next

        ' Si la tabla si lo ajusta, calculo la anchura prefijada
        If preferredWidth < table.PreferredSize.Width AndAlso preferredWidth > table.Width Then
            ' When the summed width is below the grid's own preferred width but above its current
            ' width, the grid's preferred width is used instead.
            preferredWidth = table.PreferredSize.Width
        End If

        Return New Size(preferredWidth, preferredHeight)
    End Function

#End Region

#Region "Table Methods"

    ''' <summary>
    ''' DoubleBuffered is not public on DataGridView, so it is switched on through reflection.
    ''' </summary>
    Private Sub TaskPaneTable_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Para acelerar el pintado del grid
        Dim grid As DataGridView = Me.Table
        Dim t As Type = GetType(DataGridView)
        Dim pi As PropertyInfo = t.GetProperty("DoubleBuffered", BindingFlags.Instance Or BindingFlags.NonPublic)
        pi.SetValue(grid, True, Nothing)

        Table.ClearSelection()
        Table.CurrentCell = Nothing

    End Sub

    ''' <summary>
    ''' Handling the event with Cancel set keeps the grid from showing its default error dialog for
    ''' cell values it cannot handle.
    ''' </summary>
    Private Sub Table_DataError(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewDataErrorEventArgs) Handles Table.DataError
        e.Cancel = True
    End Sub

    ''' <summary>
    ''' Layout is captured into Info before the handle is destroyed, while the grid's columns and
    ''' rows still exist.
    ''' </summary>
    Protected Overrides Sub OnHandleDestroyed(ByVal e As System.EventArgs)
        SaveColumns()
        MyBase.OnHandleDestroyed(e)
    End Sub

    ''' <summary>
    ''' Starts True, so widths set during initial layout are not counted as user edits. Data and
    ''' RestoreColumns set it back to False when they finish.
    ''' </summary>
    Friend Property IgnoreColumnWidthChanged As Boolean = True

    ''' <summary>
    ''' Showing or hiding the grid can resize columns, so tracking stops until the next Data
    ''' assignment or RestoreColumns.
    ''' </summary>
    Private Sub Table_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Table.VisibleChanged
        IgnoreColumnWidthChanged = True
    End Sub

    Private Sub Table_ColumnWidthChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewColumnEventArgs) Handles Table.ColumnWidthChanged
        If Not IgnoreColumnWidthChanged Then Info.HasChanges = True
    End Sub

    ''' <summary>
    ''' Under currency or two-decimal formats, negative values are drawn red and others black. A
    ''' value that cannot convert to Double is only traced and keeps its current colour.
    ''' </summary>
    Private Sub Table_CellFormatting(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellFormattingEventArgs) Handles Table.CellFormatting

        Select Case e.CellStyle.Format
            Case "c", "#,##0.00"
                Try
                    If Not e.Value Is Nothing AndAlso CDbl(e.Value) < 0.0# Then
                        e.CellStyle.ForeColor = Drawing.Color.Red
                    Else
                        e.CellStyle.ForeColor = Drawing.Color.Black
                    End If
                Catch ex As InvalidCastException
                    Trace.WriteLine("CellFormatting: " & ex.Message)
                End Try
        End Select

    End Sub

    ''' <summary>
    ''' Rebuilds Info.Columns from scratch with one entry per grid column. In transposed mode it
    ''' then adds an entry built from each row whose value cell carries its own style settings.
    ''' </summary>
    Friend Sub SaveColumns()

        Info.Columns.Clear()

        For Each column As DataGridViewColumn In Table.Columns
            Dim columnInfo As DataGridViewColumnInfo = New SaveToDB.DataGridViewColumnInfo(column)
            Info.Columns.Add(columnInfo)
        Next

        If IsTransposed Then
            For Each row As DataGridViewRow In Table.Rows
                Dim valueRow As DataGridViewRow = row

                ' In transposed mode, formats live on the value cell (index 1) of each row rather
                ' than on a column.
                Dim style As Windows.Forms.DataGridViewCellStyle = valueRow.Cells(1).Style

                If Not String.IsNullOrEmpty(style.Format) OrElse style.Alignment Then
                    style = Nothing

                    Dim columnInfo As DataGridViewColumnInfo = New SaveToDB.DataGridViewColumnInfo(valueRow)
                    Info.Columns.Add(columnInfo)
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Applies saved entries matched by column name; with duplicate names, the last entry wins. The
    ''' saved width goes into FillWeight, and format and alignment are set only when they have a
    ''' value. Auto-size is off during the loop and width tracking is suppressed, so the restore is
    ''' not recorded as a user edit. Nothing happens when no entries are saved.
    ''' </summary>
    Friend Sub RestoreColumns()
        If Info.Columns.Count = 0 Then Exit Sub

        Dim infoCols As New Dictionary(Of String, DataGridViewColumnInfo)()
        For Each columnInfo As DataGridViewColumnInfo In Info.Columns
            infoCols(columnInfo.ColumnName) = columnInfo
        Next

        IgnoreColumnWidthChanged = True
        Dim prevAutoSizeColumnsMode As DataGridViewAutoSizeColumnsMode = Table.AutoSizeColumnsMode
        Table.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        For Each column As DataGridViewColumn In Table.Columns
            Dim infoColumn As DataGridViewColumnInfo = Nothing
            If infoCols.TryGetValue(column.Name, infoColumn) Then
                Try
                    column.FillWeight = infoColumn.ColumnWidth
                    If Not String.IsNullOrEmpty(infoColumn.Format) Then column.DefaultCellStyle.Format = infoColumn.Format
                    If infoColumn.Alignment <> DataGridViewContentAlignment.NotSet Then column.DefaultCellStyle.Alignment = infoColumn.Alignment
                Catch ex As NullReferenceException
                    Trace.WriteLine("RestoreColumns: " & ex.Message)
                End Try
            End If
        Next
        ' Transposed rows are matched here, while the same suppression is still in force.
        RestoreTransposedColumns()

        Table.AutoSizeColumnsMode = prevAutoSizeColumnsMode
        IgnoreColumnWidthChanged = False

    End Sub

    ''' <summary>
    ''' Looks up each row by the field name in its first cell and applies the saved format and
    ''' alignment to its value cell.
    ''' </summary>
    Friend Sub RestoreTransposedColumns()
        If Not IsTransposed Then Return
        If Info.Columns.Count = 0 Then Exit Sub

        Dim infoColumns As New Dictionary(Of String, DataGridViewColumnInfo)()
        For Each columnInfo As DataGridViewColumnInfo In Info.Columns
            infoColumns(columnInfo.ColumnName) = columnInfo
        Next

        For Each row As DataGridViewRow In Table.Rows
            Dim valueRow As DataGridViewRow = row
            Dim infoColumn As DataGridViewColumnInfo = Nothing
            If infoColumns.TryGetValue(CStr(row.Cells(0).Value), infoColumn) Then
                Try
                    If Not String.IsNullOrEmpty(infoColumn.Format) Then valueRow.Cells(1).Style.Format = infoColumn.Format
                    If infoColumn.Alignment <> DataGridViewContentAlignment.NotSet Then valueRow.Cells(1).Style.Alignment = infoColumn.Alignment
                Catch ex As NullReferenceException
                    Trace.WriteLine("RestoreColumns: " & ex.Message)
                End Try
            End If
        Next

    End Sub

    ''' <summary>
    ''' In normal mode this clears both the column's format and its alignment. In transposed mode
    ''' only the cell's format is cleared and its alignment is kept. SaveColumns then brings Info up
    ''' to date.
    ''' </summary>
    Private Sub MenuItemFormatGeneral_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuItemFormatGeneral.Click
        If IsTransposed Then
            Table.CurrentCell.Style.Format = String.Empty
        Else
            Dim columnStyle As Windows.Forms.DataGridViewCellStyle = Table.Columns(Table.CurrentCell.ColumnIndex).DefaultCellStyle
            columnStyle.Format = String.Empty
            columnStyle.Alignment = DataGridViewContentAlignment.NotSet
        End If
        SaveColumns()
    End Sub

    ''' <summary>
    ''' The type comes from the column's data type in normal mode, or from the current cell value's
    ''' runtime type when transposed. Decimal and Double get two decimals; every other type, and an
    ''' empty cell, gets whole-number grouping.
    ''' </summary>
    Private Sub MenuItemFormatNumber_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItemFormatNumber.Click
        Dim valueType As String
        Dim format As String

        If Not IsTransposed Then
            valueType = Data.Columns(Table.CurrentCell.ColumnIndex).DataType.ToString()
        Else
            If Table.CurrentCell.Value Is Nothing Then
                valueType = Nothing
            Else
                valueType = Table.CurrentCell.Value.GetType().ToString()
            End If
        End If

        Select Case valueType
            Case "System.Decimal", "System.Double" : format = "#,##0.00"
            Case "System.Int16", "System.Int32", "System.Int64", "System.Byte" : format = "#,##0"
            Case Else : format = "#,##0"
        End Select

        ' Only the normal-column path also forces right alignment.
        If IsTransposed Then
            Table.CurrentCell.Style.Format = format
        Else
            Dim columnStyle As Windows.Forms.DataGridViewCellStyle = Table.Columns(Table.CurrentCell.ColumnIndex).DefaultCellStyle
            columnStyle.Format = format
            columnStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        End If
        SaveColumns()
    End Sub

    ''' <summary>
    ''' Left stores NotSet, which the right-click menu also shows as left.
    ''' </summary>
    Private Sub MenuItemAlignmentLeft_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItemAlignmentLeft.Click
        If IsTransposed Then
            Table.CurrentCell.Style.Alignment = DataGridViewContentAlignment.NotSet
        Else
            Table.Columns(Table.CurrentCell.ColumnIndex).DefaultCellStyle.Alignment = DataGridViewContentAlignment.NotSet
        End If
        SaveColumns()
    End Sub

    Private Sub MenuItemAlignmentCenter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItemAlignmentCenter.Click
        If IsTransposed Then
            Table.CurrentCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        Else
            Table.Columns(Table.CurrentCell.ColumnIndex).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        End If
        SaveColumns()
    End Sub

    Private Sub MenuItemAlignmentRight_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItemAlignmentRight.Click
        If IsTransposed Then
            Table.CurrentCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
        Else
            Table.Columns(Table.CurrentCell.ColumnIndex).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        End If
        SaveColumns()
    End Sub

    ''' <summary>
    ''' Fits every column to its content once. Unlike the format and alignment items, it does not
    ''' call SaveColumns.
    ''' </summary>
    Private Sub AutoSizeColumnsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AutoSizeColumnsToolStripMenuItem.Click
        Table.AutoResizeColumns()
    End Sub

    ''' <summary>
    ''' Menu texts are localized lazily, on the first right-click over a cell.
    ''' </summary>
    Private IsMenuTranslated As Boolean

    Private Sub TranslateMenu()
        IsMenuTranslated = True

        For Each button As ToolStripMenuItem In New ToolStripMenuItem() { _
            MenuItemFormat, MenuItemFormatGeneral, MenuItemFormatNumber, _
            MenuItemAlignment, MenuItemAlignmentLeft, MenuItemAlignmentCenter, MenuItemAlignmentRight}
            ' Each key is the item name plus ".Text". The text is replaced only when the lookup
            ' returns something non-empty that differs from the key, so a missing translation
            ' keeps the designer text.
            Dim key As String = button.Name & ".Text"
            Dim value As String = LocalizationManager.GetString(key)
            If Not String.Equals(key, value, StringComparison.Ordinal) AndAlso Not String.IsNullOrEmpty(value) Then
                button.Text = value
            End If
        Next
    End Sub

    ''' <summary>
    ''' A right-click on a cell makes that cell current and then sets the menu checks. Normal mode
    ''' reads the column's default style and data type. Transposed mode reads the cell's own style
    ''' and its value type. The number item is shown only for numeric types, and is checked when a
    ''' format is set.
    ''' </summary>
    Private Sub Table_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Table.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Right Then

            Dim pointInfo As DataGridView.HitTestInfo = Table.HitTest(e.X, e.Y)
            If pointInfo.Type = DataGridViewHitTestType.Cell Then
                If Not IsMenuTranslated Then TranslateMenu()

                Table.CurrentCell = Table.Item(pointInfo.ColumnIndex, pointInfo.RowIndex)
                Dim headerStyle As Windows.Forms.DataGridViewCellStyle = Table.CurrentCell.Style
                Dim columnNumeric As Boolean

                Dim valueType As String
                If Not IsTransposed Then
                    valueType = Data.Columns(pointInfo.ColumnIndex).DataType.ToString()
                    headerStyle = Table.Columns(Table.CurrentCell.ColumnIndex).DefaultCellStyle
                Else
                    If Table.CurrentCell.Value Is Nothing Then
                        valueType = Nothing
                    Else
                        valueType = Table.CurrentCell.Value.GetType().ToString()
                    End If
                End If

                Select Case valueType
                    Case "System.Decimal", "System.Double", "System.Int16", "System.Int32", "System.Int64", "System.Byte"
                        columnNumeric = True
                    Case Else
                        columnNumeric = False
                End Select

                If columnNumeric Then
                    MenuItemFormatNumber.Visible = True
                    MenuItemFormatNumber.Checked = Not String.IsNullOrEmpty(headerStyle.Format)
                    MenuItemFormatGeneral.Checked = Not MenuItemFormatNumber.Checked
                Else
                    MenuItemFormatNumber.Visible = False
                    MenuItemFormatGeneral.Checked = True
                End If

                ' NotSet counts as left because that is what the Left item stores.
                MenuItemAlignmentLeft.Checked = (headerStyle.Alignment = DataGridViewContentAlignment.MiddleLeft OrElse _
                    headerStyle.Alignment = DataGridViewContentAlignment.NotSet)
                MenuItemAlignmentCenter.Checked = headerStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                MenuItemAlignmentRight.Checked = headerStyle.Alignment = DataGridViewContentAlignment.MiddleRight

                ' The menu opens at the mouse position, in grid coordinates.
                ContextMenuStrip1.Show(Table, e.X, e.Y)
            End If
        End If

    End Sub
#End Region

End Class
End Namespace
