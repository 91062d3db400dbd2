Imports Galtario.Data

Namespace Galtario.ConnectionWizard
''' <summary>
''' One column of an Excel table published to a new database table: what the Excel values hold,
''' the formats to restore on the new table, and the database column it becomes.
''' </summary>
Friend Class DbPublishColumnInfo

#Region " Excel column "

    Public Property ColumnIndex As Integer
    Public Property ExcelColumnName As String
    Public Property NewExcelColumnName As String
    Public Property ExcelDataType As DbExcelType
    Public Property ExcelFormulaR1C1 As String
    Public Property ExcelHasNothing As Boolean
    Public Property ExcelMaxLength As Integer
    Public Property ExcelMaxScale As Integer
    Public Property ExcelMaxValue As Double
    Public Property ExcelMinValue As Double
    Public Property ExcelUniqueValues As Boolean
    Public Property IsFormula As Boolean
    Public Property IsRowNum As Boolean

#End Region

#Region " Formats "

    Public Property ColumnWidth As Double
    Public Property ColumnHidden As Boolean
    Public Property NumberFormat As String
    Public Property HorizontalAlignment As Object
    Public Property VerticalAlignment As Object
    Public Property WrapText As Boolean

#End Region

#Region " Database column "

    Public Property DbColumnName As String
    Public Property DbDataType As String
    Public Property IsPrimaryKey As Boolean

    ''' <summary>
    ''' A key is a column of whole numbers or GUIDs without empty cells.
    ''' </summary>
    Public ReadOnly Property CanPrimaryKey As Boolean
        Get
            Return Not IsFormula AndAlso Not IsRowNum AndAlso Not ExcelHasNothing AndAlso
                (ExcelDataType = DbExcelType.Integer OrElse ExcelDataType = DbExcelType.Guid)
        End Get
    End Property

#End Region

End Class
End Namespace
