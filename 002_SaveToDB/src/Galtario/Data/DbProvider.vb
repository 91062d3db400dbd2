Imports System.Data.Common

Namespace Galtario.Data

    ''' <summary>
    ''' One data access provider: its stored id, its ADO.NET name and factory, its kind and the
    ''' server kind it reaches.
    ''' </summary>
    Friend Class DbProvider

        ''' <param name="providerId">The stored id, e.g. Provider=SQLOLEDB, Driver={PostgreSQL Unicode}, DSN=name.</param>
        ''' <param name="providerName">The ADO.NET invariant name, e.g. System.Data.Odbc.</param>
        Friend Sub New(ByVal providerId As String, ByVal providerName As String, ByVal providerType As DbProviderType,
                       ByVal serverType As DbServerType, ByVal factory As DbProviderFactory)
            _ProviderID = providerId
            _ProviderName = providerName
            _ProviderType = providerType
            _Server = New DbServer(serverType)
            _Factory = factory
        End Sub

        Friend ReadOnly Property ProviderID As String
        Friend ReadOnly Property ProviderName As String
        Friend ReadOnly Property ProviderType As DbProviderType
        Friend ReadOnly Property Server As DbServer
        ''' <summary>
        ''' Creates the ADO.NET connections; Nothing where no ADO.NET provider is at hand.
        ''' </summary>
        Friend ReadOnly Property Factory As DbProviderFactory

        ''' <summary>
        ''' Excel query tables and pivot caches run OLE DB and ODBC connections only.
        ''' </summary>
        Friend ReadOnly Property IsQueryTableSupported As Boolean
            Get
                Return ProviderType = DbProviderType.OleDb OrElse ProviderType = DbProviderType.Odbc
            End Get
        End Property

        ''' <summary>
        ''' The statement that runs a routine of the type: {0} is the query object, {1} the
        ''' comma-separated arguments. Nothing for types that are not routines.
        ''' </summary>
        Friend Function ExecuteFormat(ByVal typeName As String) As String
            Dim isFunction = String.Equals(typeName, "FUNCTION", StringComparison.OrdinalIgnoreCase)
            If Not isFunction AndAlso Not String.Equals(typeName, "PROCEDURE", StringComparison.OrdinalIgnoreCase) Then Return Nothing
            Select Case Server.ServerType
                Case DbServerType.SqlServer
                    Return If(isFunction, "SELECT * FROM {0}({1})", "EXEC {0} {1}")
                Case DbServerType.MySQL
                    Return If(isFunction, "SELECT {0}({1})", "CALL {0}({1})")
                Case DbServerType.OracleOleDb, DbServerType.OracleODP
                    Return If(isFunction, "SELECT {0}({1}) FROM DUAL", "CALL {0}({1})")
                Case Else
                    Return If(isFunction, "SELECT * FROM {0}({1})", "CALL {0}({1})")
            End Select
        End Function

    End Class

End Namespace
