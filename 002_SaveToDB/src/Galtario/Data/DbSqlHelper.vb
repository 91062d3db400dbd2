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
        ''' Nothing gives an empty string. A date without a time part is shown as a short date,
        ''' other dates with the time; numbers are written in the ribbon culture.
        ''' </summary>
        Friend Shared Function ExcelValueToRibbonValue(ByVal value As Object) As String
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return String.Empty
            If TypeOf value Is DateTime Then
                Dim dateValue = CDate(value)
                If dateValue.TimeOfDay = TimeSpan.Zero Then
                    Return dateValue.ToString("d", AppCultureInfo)
                End If
                Return dateValue.ToString("G", AppCultureInfo)
            End If
            Return Convert.ToString(value, AppCultureInfo)
        End Function

        ''' <summary>
        ''' Reads ribbon text in the ribbon culture. An empty text gives Nothing; text that does not
        ''' fit the type throws InvalidCastException.
        ''' </summary>
        Friend Shared Function RibbonValueToExcelValue(ByVal value As String, ByVal excelType As DbExcelType) As Object
            Return ConvertText(value, excelType, AppCultureInfo)
        End Function

#End Region

#Region "SQL values"

        ''' <summary>
        ''' Reads a value taken from SQL text (already without quotes), in the invariant culture.
        ''' NULL and an empty text give Nothing.
        ''' </summary>
        Friend Shared Function SqlValueToExcelValue(ByVal value As String, ByVal excelType As DbExcelType) As Object
            If String.Equals(value, "NULL", StringComparison.OrdinalIgnoreCase) Then Return Nothing
            Try
                Return ConvertText(value, excelType, CultureInfo.InvariantCulture)
            Catch ex As InvalidCastException
                ' A value that does not fit the type stays text.
                Return value
            End Try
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

        Private Shared Function ConvertText(ByVal value As String, ByVal excelType As DbExcelType,
            ByVal culture As CultureInfo) As Object

            If String.IsNullOrEmpty(value) Then Return Nothing
            Dim text = value.Trim()
            Select Case excelType
                Case DbExcelType.Integer, DbExcelType.DecimalNumber, DbExcelType.Double, DbExcelType.Currency
                    Dim number As Double
                    If Double.TryParse(text, NumberStyles.Float Or NumberStyles.AllowThousands, culture, number) Then Return number
                Case DbExcelType.Boolean
                    Select Case text.ToUpperInvariant()
                        Case "1", "TRUE", "YES", "Y", "ON"
                            Return True
                        Case "0", "FALSE", "NO", "N", "OFF"
                            Return False
                    End Select
                    Dim flag As Boolean
                    If Boolean.TryParse(text, flag) Then Return flag
                Case DbExcelType.Date, DbExcelType.DateTime, DbExcelType.Time
                    Dim dateValue As DateTime
                    If DateTime.TryParse(text, culture, DateTimeStyles.None, dateValue) OrElse
                        DateTime.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.None, dateValue) Then
                        ' A time is kept on Excel's day zero, as Excel holds a time without a date.
                        If excelType = DbExcelType.Time Then Return DateTime.FromOADate(0).Add(dateValue.TimeOfDay)
                        Return dateValue
                    End If
                Case Else
                    Return value
            End Select
            Throw New InvalidCastException(String.Format(CultureInfo.InvariantCulture, "'{0}' is not a {1} value", value, excelType))
        End Function

    End Class

End Namespace
