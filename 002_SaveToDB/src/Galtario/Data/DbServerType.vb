Namespace Galtario.Data

    ''' <summary>
    ''' Server (dialect) kinds. Names are stored as text in server keys and export formats, and
    ''' the values are ordered. MSAccess is the zero member: an export format without a server.
    ''' </summary>
    Friend Enum DbServerType
        Unknown = -1
        MSAccess = 0
        SqlServer = 1
        MSSQL = SqlServer
        MySQL = 2
        PostgreSQL = 3
        Db2 = 4
        OracleOleDb = 5
        OracleODP = 6
        Sqlite = 7
        Text = 8
        OData = 9
    End Enum

End Namespace
