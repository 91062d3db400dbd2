' Plain data holder for one database object row. It covers the query list and object the row came
' from, its save key, translated type and editable display text, server and database identity with
' their keys, the insert, update and delete procedures with the edit procedure type, and the
' translated name and description. Each property reads and writes its backing field directly with
' no checks. All properties are String except ServerType, which is DbServerType. String fields
' start as Nothing, and ServerType starts at that type's default value.
Imports Galtario.Data

Namespace SaveToDB
Friend Class DbObjectGridInfo
    Private _QueryList As String
    Private _QueryObject As String
    Private _ObjectSaveKey As String
    Private _TranslatedType As String
    ''' <summary>
    ''' DisplayIsEditable is text, not a Boolean, so it holds whatever display string the caller
    ''' sets.
    ''' </summary>
    Private _DisplayIsEditable As String
    ''' <summary>
    ''' ServerKey and ServerDatabaseKey are stored apart from Server and Database; nothing here
    ''' derives one from the other, so changing one leaves the other as it was.
    ''' </summary>
    Private _ServerKey As String
    Private _ServerType As DbServerType
    Private _Server As String
    Private _ServerDatabaseKey As String
    Private _Database As String
    ''' <summary>
    ''' The three procedure names are independent, so each can be Nothing on its own, and
    ''' EditProcedureType is stored without being checked against them.
    ''' </summary>
    Private _InsertProcedure As String
    Private _UpdateProcedure As String
    Private _DeleteProcedure As String
    Private _EditProcedureType As String
    Private _TranslatedName As String
    Private _TranlatedDesc As String
    ''' <summary>
    ''' The constructor sets nothing, so an instance starts empty and is filled by setting
    ''' properties.
    ''' </summary>
    Public Sub New()

    End Sub
    Public Property QueryList() As String
        Get
            Return _QueryList
        End Get
        Set(ByVal value As String)
            _QueryList = value
        End Set
    End Property
    Public Property QueryObject() As String
        Get
            Return _QueryObject
        End Get
        Set(ByVal value As String)
            _QueryObject = value
        End Set
    End Property
    ''' <summary>
    ''' The save key is stored as given; this class does not compute it from schema or object name.
    ''' </summary>
    Public Property ObjectSaveKey() As String
        Get
            Return _ObjectSaveKey
        End Get
        Set(ByVal value As String)
            _ObjectSaveKey = value
        End Set
    End Property

    Public Property TranslatedType() As String
        Get
            Return _TranslatedType
        End Get
        Set(ByVal value As String)
            _TranslatedType = value
        End Set
    End Property

    Public Property DisplayIsEditable() As String
        Get
            Return _DisplayIsEditable
        End Get
        Set(ByVal value As String)
            _DisplayIsEditable = value
        End Set
    End Property

    Public Property ServerKey() As String
        Get
            Return _ServerKey
        End Get
        Set(ByVal value As String)
            _ServerKey = value
        End Set
    End Property

    Public Property ServerType() As DbServerType
        Get
            Return _ServerType
        End Get
        Set(ByVal value As DbServerType)
            _ServerType = value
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

    Public Property ServerDatabaseKey() As String
        Get
            Return _ServerDatabaseKey
        End Get
        Set(ByVal value As String)
            _ServerDatabaseKey = value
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

    Public Property InsertProcedure() As String
        Get
            Return _InsertProcedure
        End Get
        Set(ByVal value As String)
            _InsertProcedure = value
        End Set
    End Property

    Public Property UpdateProcedure() As String
        Get
            Return _UpdateProcedure
        End Get
        Set(ByVal value As String)
            _UpdateProcedure = value
        End Set
    End Property

    Public Property DeleteProcedure() As String
        Get
            Return _DeleteProcedure
        End Get
        Set(ByVal value As String)
            _DeleteProcedure = value
        End Set
    End Property

    Public Property EditProcedureType() As String
        Get
            Return _EditProcedureType
        End Get
        Set(ByVal value As String)
            _EditProcedureType = value
        End Set
    End Property

    Public Property TranslatedName() As String
        Get
            Return _TranslatedName
        End Get
        Set(ByVal value As String)
            _TranslatedName = value
        End Set
    End Property

    ''' <summary>
    ''' TranlatedDesc pairs with TranslatedName; both are stored as given, with no localization
    ''' lookup here.
    ''' </summary>
    Public Property TranlatedDesc() As String
        Get
            Return _TranlatedDesc
        End Get
        Set(ByVal value As String)
            _TranlatedDesc = value
        End Set
    End Property

End Class
End Namespace
