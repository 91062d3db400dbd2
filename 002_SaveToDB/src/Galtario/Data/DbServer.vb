Imports System.Text.RegularExpressions

Namespace Galtario.Data

    ''' <summary>
    ''' One server kind (SQL dialect): its name, capabilities, parameter syntax, data types and
    ''' object name quoting.
    ''' </summary>
    Friend Class DbServer

        Friend Sub New(ByVal serverType As DbServerType)
            _ServerType = serverType
            _DataTypes = New DbDataTypes(Me)
        End Sub

        Friend ReadOnly Property ServerType As DbServerType
        Friend ReadOnly Property DataTypes As DbDataTypes

        Friend ReadOnly Property Name As String
            Get
                Select Case ServerType
                    Case DbServerType.SqlServer
                        Return "SQL Server"
                    Case DbServerType.MySQL
                        Return "MySQL"
                    Case DbServerType.PostgreSQL
                        Return "PostgreSQL"
                    Case DbServerType.Db2
                        Return "DB2"
                    Case DbServerType.OracleOleDb
                        Return "Oracle"
                    Case DbServerType.OracleODP
                        Return "Oracle ODP.NET"
                    Case DbServerType.Sqlite
                        Return "SQLite"
                    Case DbServerType.MSAccess
                        Return "MS Access"
                    Case DbServerType.Text
                        Return "Text"
                    Case DbServerType.OData
                        Return "OData"
                    Case Else
                        Return "Unknown"
                End Select
            End Get
        End Property

#Region "Capabilities"
        ''' <summary>
        ''' A server the add-in connects to (any kind but Unknown).
        ''' </summary>
        Friend ReadOnly Property IsSaveToDB As Boolean
            Get
                Return ServerType <> DbServerType.Unknown
            End Get
        End Property
        Friend ReadOnly Property IsOData As Boolean
            Get
                Return ServerType = DbServerType.OData
            End Get
        End Property
        Friend ReadOnly Property IsText As Boolean
            Get
                Return ServerType = DbServerType.Text
            End Get
        End Property
        ''' <summary>
        ''' A database that runs SQL.
        ''' </summary>
        Friend ReadOnly Property IsSqlDB As Boolean
            Get
                Return IsSaveToDB AndAlso Not IsOData AndAlso Not IsText
            End Get
        End Property
        Friend ReadOnly Property IsSchemaSupported As Boolean
            Get
                Select Case ServerType
                    Case DbServerType.SqlServer, DbServerType.MySQL, DbServerType.PostgreSQL, DbServerType.Db2,
                         DbServerType.OracleOleDb, DbServerType.OracleODP, DbServerType.OData
                        Return True
                    Case Else
                        Return False
                End Select
            End Get
        End Property
        Friend ReadOnly Property IsDatabaseSupported As Boolean
            Get
                Select Case ServerType
                    Case DbServerType.SqlServer, DbServerType.MySQL, DbServerType.PostgreSQL, DbServerType.Db2
                        Return True
                    Case Else
                        Return False
                End Select
            End Get
        End Property
        ''' <summary>
        ''' The database is a file (SQLite, Access, text files).
        ''' </summary>
        Friend ReadOnly Property IsFileNameSupported As Boolean
            Get
                Select Case ServerType
                    Case DbServerType.Sqlite, DbServerType.MSAccess, DbServerType.Text
                        Return True
                    Case Else
                        Return False
                End Select
            End Get
        End Property
        ''' <summary>
        ''' The regular expression of a parameter in SQL code; its group "name" is the name.
        ''' </summary>
        Friend ReadOnly Property SqlParameterPattern As String
            Get
                Select Case ServerType
                    Case DbServerType.OracleOleDb, DbServerType.OracleODP, DbServerType.Db2
                        Return "(?<!:):(?<name>[A-Za-z_]\w*)"
                    Case Else
                        Return "@(?<name>[A-Za-z_]\w*)"
                End Select
            End Get
        End Property
#End Region

#Region "Object names"
        ''' <summary>
        ''' Quotes a name when it is not a plain identifier (on PostgreSQL also when it has upper
        ''' case letters, which an unquoted name loses).
        ''' </summary>
        Friend Function QuoteName(ByVal name As String) As String
            If String.IsNullOrEmpty(name) Then Return name
            Dim plain = Regex.IsMatch(name, "^[A-Za-z_][A-Za-z0-9_]*$")
            If plain AndAlso ServerType = DbServerType.PostgreSQL Then plain = (name = name.ToLowerInvariant())
            If plain Then Return name
            Select Case ServerType
                Case DbServerType.SqlServer, DbServerType.MSAccess
                    Return "[" & name.Replace("]", "]]") & "]"
                Case DbServerType.MySQL
                    Return "`" & name.Replace("`", "``") & "`"
                Case Else
                    Return """" & name.Replace("""", """""") & """"
            End Select
        End Function

        ''' <summary>
        ''' The object as written in SQL: schema.name with the names quoted where needed, the name
        ''' alone on servers without schemas, Nothing without a name.
        ''' </summary>
        Friend Function GetQueryObject(ByVal schema As String, ByVal name As String) As String
            If String.IsNullOrEmpty(name) Then Return Nothing
            If String.IsNullOrEmpty(schema) OrElse Not IsSchemaSupported Then Return QuoteName(name)
            Return QuoteName(schema) & "." & QuoteName(name)
        End Function

        ''' <summary>
        ''' The query object without quotes, e.g. dbo.Orders for [dbo].[Orders].
        ''' </summary>
        Friend Function GetCanonicObject(ByVal queryObject As String) As String
            If String.IsNullOrEmpty(queryObject) Then Return queryObject
            Dim info As New DbObjectInfo
            info.SetQueryObject(queryObject)
            Return info.QueryObject
        End Function
#End Region

        ''' <summary>
        ''' Two servers are equal when both are Nothing or of the same kind.
        ''' </summary>
        Friend Overloads Shared Function Equals(ByVal a As DbServer, ByVal b As DbServer) As Boolean
            If a Is Nothing OrElse b Is Nothing Then Return a Is b
            Return a.ServerType = b.ServerType
        End Function

    End Class

End Namespace
