' Captures a grid column's display settings, built either from a DataGridViewColumn or from a
' settings row whose first cell names the column and whose second cell's style gives format and
' alignment; the row constructor leaves ColumnWidth at zero.
Imports System.Windows.Forms

Namespace SaveToDB
Friend Class DataGridViewColumnInfo
    Friend Property ListObjectName As String
    Friend Property Name As String
    Friend ReadOnly Property ID As String
        Get
            ' The null character between the two parts keeps pairs such as ("ab","c") and
            ' ("a","bc") from producing the same ID.
            Return ListObjectName & ChrW(0) & Name
        End Get
    End Property
    Friend Property ColumnName As String
    Friend Property ColumnWidth As Integer
    Friend Property Format As String
    Friend Property Alignment As DataGridViewContentAlignment

    Public Sub New()
    End Sub

    Public Sub New(ByVal column As DataGridViewColumn)
        Me.ColumnName = column.Name
        Me.ColumnWidth = column.Width
        With column.DefaultCellStyle
            Me.Format = .Format
            Me.Alignment = .Alignment
        End With
    End Sub

    Public Sub New(ByVal row As DataGridViewRow)
        Me.ColumnName = CStr(row.Cells(0).Value)
        With row.Cells(1).Style
            Me.Format = .Format
            Me.Alignment = .Alignment
        End With
    End Sub
End Class
End Namespace
