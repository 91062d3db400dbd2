' Wraps one database-bound list object so the connection wizard can show where it lives and what
' it reads (sheet, list name, server, database, user and query object) and can switch it to a new
' connection. Every read-only property reads the wrapped object on each call, so the values follow
' its current state rather than a snapshot.
Imports Galtario.Data
Imports Galtario.ConnectionWizard

Namespace SaveToDB
Friend Class ChangeConnectionInfo
    Implements IChangeConnectionInfo

    Private _sd As DbListObject

    Friend ReadOnly Property sd As DbListObject
        Get
            Return _sd
        End Get
    End Property

    Public Property Apply As Boolean Implements IChangeConnectionInfo.Apply

    Public ReadOnly Property SheetName As String Implements IChangeConnectionInfo.SheetName
        Get
            Return sd.Worksheet.Name
        End Get
    End Property

    Public ReadOnly Property ListObjectName As String Implements IChangeConnectionInfo.ListObjectName
        Get
            Return sd.Name
        End Get
    End Property

    Public ReadOnly Property Server As String Implements IChangeConnectionInfo.Server
        Get
            Return sd.Connection.ServerDisplayName
        End Get
    End Property

    Public ReadOnly Property Database As String Implements IChangeConnectionInfo.Database
        Get
            Return sd.Connection.Database
        End Get
    End Property

    Public ReadOnly Property UserName As String Implements IChangeConnectionInfo.UserName
        Get
            Return sd.Connection.UserName
        End Get
    End Property

    Public ReadOnly Property QueryObject As String Implements IChangeConnectionInfo.QueryObject
        Get
            Return sd.QueryObject
        End Get
    End Property

    ''' <summary>
    ''' Keeps the given list object for the life of this wrapper; every property dereferences it, so
    ''' a null argument only fails at the first property read.
    ''' </summary>
    Public Sub New(ByVal sd As DbListObject)
        _sd = sd
    End Sub

    Public Sub ChangeConnection(ByVal connection As DbObjectConnection) Implements IChangeConnectionInfo.ChangeConnection
        ' The switch is handed entirely to the wrapped list object; the Apply flag is not
        ' consulted here.
        sd.ChangeConnection(connection)
    End Sub
End Class
End Namespace
