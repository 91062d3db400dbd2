' Plain data holder describing one handler row tied to a database object. It records where the row
' was queried, which object, column and event it attaches to, and the handler's own schema, name,
' type, target sheet, translated texts, menu order and edit parameters. Every property is a String
' that reads and writes its backing field directly, with no validation or conversion. Every field
' stays Nothing until a caller sets it.
Namespace SaveToDB
Friend Class DbHandlerGridInfo
    Private _SheetName As String
    Private _QueryObject As String
    Private _Server As String
    Private _Database As String
    Private _ObjectSchema As String
    Private _ObjectName As String
    Private _ColumnName As String
    Private _EventName As String
    Private _HandlerSchema As String
    Private _HandlerName As String
    Private _HandlerType As String
    Private _TargetSheet As String
    Private _TranslatedHandlerName As String
    Private _TranslatedHandlerDescription As String
    ''' <summary>
    ''' MenuOrder is held as text like every other field here, so nothing in this class compares or
    ''' sorts it numerically.
    ''' </summary>
    Private _MenuOrder As String
    ''' <summary>
    ''' EditParameters stays an opaque string; no parsing happens in this class.
    ''' </summary>
    Private _EditParameters As String
    ''' <summary>
    ''' The constructor sets nothing, so an instance starts empty and is filled property by
    ''' property.
    ''' </summary>
    Public Sub New()

    End Sub
    Public Property SheetName() As String
        Get
            Return _SheetName
        End Get
        Set(ByVal value As String)
            _SheetName = value
        End Set
    End Property
    ''' <summary>
    ''' SheetName, QueryObject, Server and Database are loose strings that are not tied to any
    ''' connection object, so they are never checked against the live workbook.
    ''' </summary>
    Public Property QueryObject() As String
        Get
            Return _QueryObject
        End Get
        Set(ByVal value As String)
            _QueryObject = value
        End Set
    End Property
    Public Property Server() As String
        Get
            Return _Server
        End Get
        Set(ByVal value As String)
            _Server = value
        End Set
    End Property
    Public Property Database() As String
        Get
            Return _Database
        End Get
        Set(ByVal value As String)
            _Database = value
        End Set
    End Property

    Public Property ObjectSchema() As String
        Get
            Return _ObjectSchema
        End Get
        Set(ByVal value As String)
            _ObjectSchema = value
        End Set
    End Property

    Public Property ObjectName() As String
        Get
            Return _ObjectName
        End Get
        Set(ByVal value As String)
            _ObjectName = value
        End Set
    End Property

    Public Property ColumnName() As String
        Get
            Return _ColumnName
        End Get
        Set(ByVal value As String)
            _ColumnName = value
        End Set
    End Property

    Public Property EventName() As String
        Get
            Return _EventName
        End Get
        Set(ByVal value As String)
            _EventName = value
        End Set
    End Property

    Public Property HandlerSchema() As String
        Get
            Return _HandlerSchema
        End Get
        Set(ByVal value As String)
            _HandlerSchema = value
        End Set
    End Property

    Public Property HandlerName() As String
        Get
            Return _HandlerName
        End Get
        Set(ByVal value As String)
            _HandlerName = value
        End Set
    End Property

    Public Property HandlerType() As String
        Get
            Return _HandlerType
        End Get
        Set(ByVal value As String)
            _HandlerType = value
        End Set
    End Property

    Public Property TargetSheet() As String
        Get
            Return _TargetSheet
        End Get
        Set(ByVal value As String)
            _TargetSheet = value
        End Set
    End Property

    ''' <summary>
    ''' The translated name and description are stored as given, with no localization lookup, unlike
    ''' DbListObjectInfo.TranslatedName, which calls LocalizationManager.
    ''' </summary>
    Public Property TranslatedHandlerName() As String
        Get
            Return _TranslatedHandlerName
        End Get
        Set(ByVal value As String)
            _TranslatedHandlerName = value
        End Set
    End Property

    Public Property TranslatedHandlerDescription() As String
        Get
            Return _TranslatedHandlerDescription
        End Get
        Set(ByVal value As String)
            _TranslatedHandlerDescription = value
        End Set
    End Property

    Public Property MenuOrder() As String
        Get
            Return _MenuOrder
        End Get
        Set(ByVal value As String)
            _MenuOrder = value
        End Set
    End Property

    Public Property EditParameters() As String
        Get
            Return _EditParameters
        End Get
        Set(ByVal value As String)
            _EditParameters = value
        End Set
    End Property

End Class
End Namespace
