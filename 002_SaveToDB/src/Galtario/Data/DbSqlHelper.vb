Imports System.Globalization

Namespace Galtario.Data

    ''' <summary>
    ''' Value conversions between SQL literal text, Excel cell values and the text shown on the
    ''' ribbon.
    ''' </summary>
    Friend NotInheritable Class DbSqlHelper

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The culture of ribbon text, set at start-up to Excel's culture.
        ''' </summary>
        Friend Shared Property AppCultureInfo As CultureInfo = CultureInfo.CurrentCulture

        ''' <summary>
        ''' True for 1, true, yes, y and on in any case; False for anything else.
        ''' </summary>
        Friend Shared Function GetBooleanValue(ByVal value As String) As Boolean
            If String.IsNullOrEmpty(value) Then Return False
            Select Case value.Trim().ToUpperInvariant()
                Case "1", "TRUE", "YES", "Y", "ON"
                    Return True
                Case Else
                    Return False
            End Select
        End Function

#Region "Ribbon values"

        ''' <summary>
        ''' The ribbon text of an Excel value, as fields and parameters show it.
        ''' </summary>
        Friend Shared Function ExcelValueToRibbonValue(ByVal value As Object) As String
            Return DbDataTypes.ExcelValueToRibbonValue(value)
        End Function

        ''' <summary>
        ''' Reads ribbon text as a value of the type, as fields and parameters read it; text that
        ''' does not fit the type throws InvalidCastException.
        ''' </summary>
        Friend Shared Function RibbonValueToExcelValue(ByVal value As String, ByVal excelType As DbExcelType) As Object
            Return DbDataTypes.RibbonValueToExcelValue(value, excelType)
        End Function

#End Region

#Region "SQL values"

        ''' <summary>
        ''' Reads a value taken from SQL text (already without quotes) in the invariant culture, as
        ''' the value types the ribbon gives (Long, Decimal, Double, Boolean, DateTime, TimeSpan,
        ''' Guid, text). NULL and an empty text give Nothing; a value that does not fit the type
        ''' stays text.
        ''' </summary>
        Friend Shared Function SqlValueToExcelValue(ByVal value As String, ByVal excelType As DbExcelType) As Object
            If String.IsNullOrEmpty(value) OrElse String.Equals(value, "NULL", StringComparison.OrdinalIgnoreCase) Then Return Nothing
            Dim text = value.Trim()
            Dim culture = CultureInfo.InvariantCulture
            Select Case excelType
                Case DbExcelType.Integer
                    Dim number As Long
                    If Long.TryParse(text, NumberStyles.Integer, culture, number) Then Return number
                Case DbExcelType.DecimalNumber
                    Dim number As Decimal
                    If Decimal.TryParse(text, NumberStyles.Float, culture, number) Then Return number
                Case DbExcelType.Double, DbExcelType.Currency
                    Dim number As Double
                    If Double.TryParse(text, NumberStyles.Float, culture, number) Then Return number
                Case DbExcelType.Boolean
                    Select Case text.ToUpperInvariant()
                        Case "1", "TRUE", "T"
                            Return True
                        Case "0", "FALSE", "F"
                            Return False
                    End Select
                Case DbExcelType.Date, DbExcelType.DateTime
                    Dim dateValue As DateTime
                    If DateTime.TryParse(text, culture, DateTimeStyles.None, dateValue) Then Return dateValue
                Case DbExcelType.Time
                    Dim timeValue As TimeSpan
                    If TimeSpan.TryParse(text, culture, timeValue) Then Return timeValue
                Case DbExcelType.Guid
                    Dim guidValue As Guid
                    If Guid.TryParse(text, guidValue) Then Return guidValue
            End Select
            Return value
        End Function

        ''' <summary>
        ''' Drops trailing white space and semicolons, so the text ends where the last statement
        ''' ends.
        ''' </summary>
        Friend Shared Function FormatExcelSqlCommandEnd(ByVal sql As String) As String
            If sql Is Nothing Then Return Nothing
            Return sql.TrimEnd(" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf, ";"c)
        End Function

#End Region

    End Class

End Namespace
