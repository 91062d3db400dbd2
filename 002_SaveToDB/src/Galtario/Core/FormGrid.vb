Namespace Galtario.Core
''' <summary>
''' A window that shows a table in a grid, with a status line; the table may be shown transposed.
''' </summary>
Public Class FormGrid
    Inherits Form

    ''' <summary>When a table is shown transposed (its columns as rows).</summary>
    Public Enum ShowDataMode
        ''' <summary>Never.</summary>
        No = 0
        ''' <summary>Always.</summary>
        Yes = 1
        ''' <summary>When the table has a single row.</summary>
        Auto = 2
        ''' <summary>Always (the name event handlers use).</summary>
        Transposed = Yes
        ''' <summary>When the table has a single row (the name event handlers use).</summary>
        TransposedAuto = Auto
    End Enum

    Private ReadOnly _Grid As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True,
        .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
        .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells}
    Private ReadOnly _Status As New ToolStripStatusLabel()

    Public Sub New()
        Width = 640
        Height = 480
        StartPosition = FormStartPosition.CenterScreen
        Controls.Add(_Grid)
        Dim statusStrip As New StatusStrip()
        statusStrip.Items.Add(_Status)
        Controls.Add(statusStrip)
    End Sub

    ''' <summary>The text of the status line.</summary>
    Friend Property StatusString As String
        Get
            Return _Status.Text
        End Get
        Set(value As String)
            _Status.Text = value
        End Set
    End Property

    ''' <summary>When the next Data is shown transposed.</summary>
    Friend Property TransposeMode As ShowDataMode

    Private _Data As DataTable
    ''' <summary>The table shown.</summary>
    Friend Property Data As DataTable
        Get
            Return _Data
        End Get
        Set(value As DataTable)
            _Data = value
            Dim transpose = value IsNot Nothing AndAlso (TransposeMode = ShowDataMode.Yes OrElse
                (TransposeMode = ShowDataMode.Auto AndAlso value.Rows.Count = 1))
            _Grid.DataSource = If(transpose, TransposeDataTable(value), value)
        End Set
    End Property

    ''' <summary>
    ''' One row per column of table: its name, then its value in each row of table.
    ''' </summary>
    Private Shared Function TransposeDataTable(table As DataTable) As DataTable
        Dim result As New DataTable() With {.Locale = table.Locale}
        result.Columns.Add(LocalizationManager.GetString("ColumnName_Field").Replace("ColumnName_", ""), GetType(String))
        If table.Rows.Count = 1 Then
            result.Columns.Add(LocalizationManager.GetString("ColumnName_Value").Replace("ColumnName_", ""), GetType(Object))
        Else
            For i = 1 To table.Rows.Count
                result.Columns.Add(i.ToString(Globalization.CultureInfo.InvariantCulture), GetType(Object))
            Next
        End If
        For Each column As DataColumn In table.Columns
            Dim values As New List(Of Object) From {column.ColumnName}
            For Each row As DataRow In table.Rows
                values.Add(row(column))
            Next
            result.Rows.Add(values.ToArray())
        Next
        Return result
    End Function

End Class
End Namespace
