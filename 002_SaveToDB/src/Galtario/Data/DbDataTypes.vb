Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace Galtario.Data

    ''' <summary>
    ''' The data types of one server: their properties, SQL literals of Excel values, and the
    ''' conversions between ribbon text and Excel values.
    ''' </summary>
    Friend Class DbDataTypes

        Private ReadOnly _Server As DbServer
        Private ReadOnly _Properties As New Dictionary(Of String, DbDataTypeProperties)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(ByVal server As DbServer)
            _Server = server
        End Sub

#Region "Data type properties"
        ''' <summary>
        ''' The properties of a type name such as "nvarchar", "character varying(50)",
        ''' "int unsigned" or "Edm.String"; Nothing for an empty name. Unknown names are text
        ''' that is not used in WHERE clauses.
        ''' </summary>
        Friend Function GetDataTypeProperties(ByVal dataType As String) As DbDataTypeProperties
            If String.IsNullOrEmpty(dataType) Then Return Nothing
            Dim result As DbDataTypeProperties = Nothing
            If _Properties.TryGetValue(dataType, result) Then Return result
            Dim baseName = Regex.Replace(dataType, "\(.*\)|\bunsigned\b|\bzerofill\b", "").Trim().ToLowerInvariant()
            result = New DbDataTypeProperties(_Server, baseName)
            _Properties(dataType) = result
            Return result
        End Function
#End Region

#Region "SQL values"
        ''' <summary>
        ''' Renders an Excel value as an SQL literal of the type: NULL for Nothing (and for an
        ''' empty string in a nullable non-text column), numbers in invariant form, dates as
        ''' 'yyyy-MM-dd HH:mm:ss', text quoted.
        ''' </summary>
        Friend Function ExcelValueToSqlValue(ByVal value As Object, ByVal dataTypeProperties As DbDataTypeProperties,
                                             ByVal isNullable As Boolean) As String
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return "NULL"
            Dim excelType As DbExcelType = If(dataTypeProperties Is Nothing, GetExcelType(value), dataTypeProperties.ExcelType)
            If TypeOf value Is String AndAlso CStr(value).Length = 0 AndAlso isNullable AndAlso
                excelType <> DbExcelType.Text AndAlso excelType <> DbExcelType.UniqueString Then Return "NULL"
            Select Case excelType
                Case DbExcelType.Integer, DbExcelType.DecimalNumber, DbExcelType.Double, DbExcelType.Currency
                    If TypeOf value Is String Then value = RibbonValueToExcelValue(CStr(value), excelType)
                    Return Convert.ToString(value, CultureInfo.InvariantCulture)
                Case DbExcelType.Boolean
                    If TypeOf value Is String Then value = RibbonValueToExcelValue(CStr(value), excelType)
                    Dim b = CBool(value)
                    If _Server.ServerType = DbServerType.PostgreSQL Then Return If(b, "TRUE", "FALSE")
                    Return If(b, "1", "0")
                Case DbExcelType.Date, DbExcelType.DateTime, DbExcelType.Time
                    Dim d As DateTime
                    If TypeOf value Is DateTime Then
                        d = CDate(value)
                    ElseIf TypeOf value Is Double Then
                        d = DateTime.FromOADate(CDbl(value))
                    ElseIf TypeOf value Is TimeSpan Then
                        d = DateTime.MinValue.Add(CType(value, TimeSpan))
                    Else
                        Return Quote(Convert.ToString(value, CultureInfo.InvariantCulture), False)
                    End If
                    Select Case excelType
                        Case DbExcelType.Date
                            Return "'" & d.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) & "'"
                        Case DbExcelType.Time
                            Return "'" & d.ToString("HH:mm:ss", CultureInfo.InvariantCulture) & "'"
                        Case Else
                            Return "'" & d.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
                    End Select
                Case Else
                    Return Quote(Convert.ToString(value, CultureInfo.InvariantCulture),
                                 dataTypeProperties IsNot Nothing AndAlso dataTypeProperties.IsUnicode)
            End Select
        End Function

        Private Function Quote(ByVal value As String, ByVal isUnicode As Boolean) As String
            Dim text = "'" & value.Replace("'", "''") & "'"
            If _Server.ServerType = DbServerType.MySQL Then text = text.Replace("\", "\\")
            Return If(isUnicode AndAlso _Server.ServerType = DbServerType.SqlServer, "N" & text, text)
        End Function

        ''' <summary>
        ''' The Excel type of a value of unknown column type.
        ''' </summary>
        Friend Shared Function GetExcelType(ByVal value As Object) As DbExcelType
            If TypeOf value Is Boolean Then Return DbExcelType.Boolean
            If TypeOf value Is DateTime Then Return DbExcelType.DateTime
            If TypeOf value Is TimeSpan Then Return DbExcelType.Time
            If TypeOf value Is Guid Then Return DbExcelType.Guid
            If TypeOf value Is Decimal Then Return DbExcelType.DecimalNumber
            If TypeOf value Is Double OrElse TypeOf value Is Single Then Return DbExcelType.Double
            If TypeOf value Is Integer OrElse TypeOf value Is Long OrElse TypeOf value Is Short OrElse
                TypeOf value Is Byte Then Return DbExcelType.Integer
            Return DbExcelType.Text
        End Function
#End Region

#Region "Ribbon values"
        ''' <summary>
        ''' Converts ribbon text to an Excel value of the type: Nothing for empty text, Long,
        ''' Decimal, Double, Boolean, DateTime, TimeSpan, Guid, or the text. Numbers and dates read
        ''' in the current culture or the invariant one. Throws InvalidCastException when the text
        ''' is not of the type.
        ''' </summary>
        Friend Shared Function RibbonValueToExcelValue(ByVal value As String, ByVal excelType As DbExcelType) As Object
            If String.IsNullOrEmpty(value) Then Return Nothing
            Dim text = value.Trim()
            Dim cultures = {CultureInfo.CurrentCulture, CultureInfo.InvariantCulture}
            For Each culture In cultures
                Select Case excelType
                    Case DbExcelType.Integer
                        Dim l As Long
                        If Long.TryParse(text, NumberStyles.Integer Or NumberStyles.AllowThousands, culture, l) Then Return l
                    Case DbExcelType.DecimalNumber
                        Dim m As Decimal
                        If Decimal.TryParse(text, NumberStyles.Number, culture, m) Then Return m
                    Case DbExcelType.Double, DbExcelType.Currency
                        Dim d As Double
                        If Double.TryParse(text, NumberStyles.Float Or NumberStyles.AllowThousands Or NumberStyles.AllowCurrencySymbol, culture, d) Then Return d
                    Case DbExcelType.Boolean
                        Select Case text.ToUpperInvariant()
                            Case "TRUE", "1", "YES", "-1"
                                Return True
                            Case "FALSE", "0", "NO"
                                Return False
                        End Select
                    Case DbExcelType.Date, DbExcelType.DateTime
                        Dim d As DateTime
                        If DateTime.TryParse(text, culture, DateTimeStyles.None, d) Then Return d
                    Case DbExcelType.Time
                        Dim t As TimeSpan
                        If TimeSpan.TryParse(text, culture, t) Then Return t
                        Dim d As DateTime
                        If DateTime.TryParse(text, culture, DateTimeStyles.NoCurrentDateDefault, d) Then Return d.TimeOfDay
                    Case DbExcelType.Guid
                        Dim g As Guid
                        If Guid.TryParse(text, g) Then Return g
                    Case Else
                        Return value
                End Select
            Next
            Throw New InvalidCastException(String.Format(CultureInfo.InvariantCulture, "'{0}' is not a {1} value.", value, excelType))
        End Function

        ''' <summary>
        ''' The ribbon text of an Excel value: empty for Nothing, yyyy-MM-dd for dates (with
        ''' HH:mm:ss when there is a time), hh:mm:ss for times, numbers in the current culture.
        ''' </summary>
        Friend Shared Function ExcelValueToRibbonValue(ByVal value As Object) As String
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return String.Empty
            If TypeOf value Is DateTime Then
                Dim d = CDate(value)
                Return d.ToString(If(d.TimeOfDay = TimeSpan.Zero, "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss"), CultureInfo.InvariantCulture)
            End If
            If TypeOf value Is TimeSpan Then Return CType(value, TimeSpan).ToString("hh\:mm\:ss", CultureInfo.InvariantCulture)
            Return Convert.ToString(value, CultureInfo.CurrentCulture)
        End Function
#End Region

    End Class

    ''' <summary>
    ''' The properties of one SQL data type on one server.
    ''' </summary>
    Friend Class DbDataTypeProperties

        Private ReadOnly _Server As DbServer

        Friend Sub New(ByVal server As DbServer, ByVal dataType As String)
            _Server = server
            _DataType = dataType
            Dim isSqlServer = server.ServerType = DbServerType.SqlServer
            Select Case dataType
                Case "int", "integer", "bigint", "smallint", "tinyint", "mediumint", "int2", "int4", "int8",
                     "serial", "bigserial", "smallserial", "year", "edm.int16", "edm.int32", "edm.int64", "edm.byte", "edm.sbyte"
                    _ExcelType = DbExcelType.Integer
                Case "decimal", "numeric", "number", "dec", "edm.decimal"
                    _ExcelType = DbExcelType.DecimalNumber
                Case "float", "real", "double", "double precision", "float4", "float8", "binary_double", "binary_float",
                     "edm.double", "edm.single"
                    _ExcelType = DbExcelType.Double
                Case "money", "smallmoney"
                    _ExcelType = DbExcelType.Currency
                Case "bit", "boolean", "bool", "edm.boolean"
                    _ExcelType = DbExcelType.Boolean
                Case "date", "edm.date"
                    _ExcelType = DbExcelType.Date
                Case "datetime", "datetime2", "smalldatetime", "datetimeoffset", "timestamp without time zone",
                     "timestamp with time zone", "timestamptz", "edm.datetime", "edm.datetimeoffset"
                    _ExcelType = DbExcelType.DateTime
                Case "timestamp", "rowversion"
                    ' On SQL Server a row version, elsewhere a date and time.
                    _ExcelType = If(isSqlServer, DbExcelType.Text, DbExcelType.DateTime)
                    _IsReadOnly = isSqlServer
                Case "time", "time without time zone", "time with time zone", "timetz", "edm.time", "edm.timeofday"
                    _ExcelType = DbExcelType.Time
                Case "uniqueidentifier", "uuid", "edm.guid"
                    _ExcelType = DbExcelType.Guid
                Case "char", "varchar", "nchar", "nvarchar", "character", "character varying", "varchar2", "nvarchar2",
                     "national character varying", "national character", "citext", "name", "sysname",
                     "tinytext", "enum", "set", "edm.string", "variant"
                    _ExcelType = DbExcelType.Text
                    _IsWhereSuitable = True
                Case "text", "ntext", "mediumtext", "longtext", "clob", "nclob"
                    _ExcelType = DbExcelType.Text
                    _IsWhereSuitable = Not isSqlServer
                Case Else
                    ' Binary, XML, JSON, spatial and user-defined types.
                    _ExcelType = DbExcelType.Text
                    _IsWhereSuitable = False
            End Select
            If _ExcelType <> DbExcelType.Text Then _IsWhereSuitable = True
        End Sub

        Friend ReadOnly Property DataType As String
        Friend ReadOnly Property ExcelType As DbExcelType
        ''' <summary>
        ''' Values of the type can be compared in a WHERE clause.
        ''' </summary>
        Friend ReadOnly Property IsWhereSuitable As Boolean
        ''' <summary>
        ''' The server sets the value (SQL Server row versions).
        ''' </summary>
        Friend ReadOnly Property IsReadOnly As Boolean
        Friend ReadOnly Property IsUnicode As Boolean
            Get
                Return DataType.StartsWith("n", StringComparison.Ordinal) AndAlso ExcelType = DbExcelType.Text
            End Get
        End Property

        ''' <summary>
        ''' The type as written in CREATE TABLE: a length for character and binary types (-1 is
        ''' max), precision and scale for decimals, e.g. nvarchar(50), decimal(18,2).
        ''' </summary>
        Friend Function FormatDataType(ByVal maxLength As String, ByVal precision As String, ByVal scale As String) As String
            Select Case DataType
                Case "char", "varchar", "nchar", "nvarchar", "character", "character varying", "varchar2", "nvarchar2",
                     "binary", "varbinary"
                    If String.IsNullOrEmpty(maxLength) Then Return DataType
                    If maxLength = "-1" Then
                        Return If(_Server.ServerType = DbServerType.SqlServer, DataType & "(max)", "text")
                    End If
                    Return DataType & "(" & maxLength & ")"
                Case "decimal", "numeric", "number", "dec"
                    If String.IsNullOrEmpty(precision) Then Return DataType
                    If String.IsNullOrEmpty(scale) Then Return DataType & "(" & precision & ")"
                    Return DataType & "(" & precision & "," & scale & ")"
                Case Else
                    Return DataType
            End Select
        End Function

        ''' <summary>
        ''' How a column of the type appears in a SELECT list: its quoted name, or on SQL Server an
        ''' expression that turns spatial and hierarchy values into text.
        ''' </summary>
        Friend Function FormatSelectField(ByVal name As String) As String
            Dim quoted = _Server.QuoteName(name)
            Select Case DataType
                Case "geography", "geometry", "hierarchyid"
                    If _Server.ServerType = DbServerType.SqlServer Then
                        Return quoted & ".ToString() AS " & _Server.QuoteName(name)
                    End If
            End Select
            Return quoted
        End Function

    End Class

End Namespace
