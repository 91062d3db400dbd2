Imports System.Data.Common
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Data.SqlClient

Namespace Galtario.Data

    ''' <summary>
    ''' The known providers and the lookup by stored id.
    ''' </summary>
    Friend NotInheritable Class DbProviders
        ''' <summary>
        ''' Only shared members are used, so the private constructor keeps the class from being
        ''' instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The ADO.NET invariant names given to the providers below. The web name belongs to the
        ''' add-in's own HTTP factory.
        ''' </summary>
        Friend Const OdbcProviderName As String = "System.Data.Odbc"
        Friend Const OleDbProviderName As String = "System.Data.OleDb"
        Friend Const SqlClientProviderName As String = "System.Data.SqlClient"
        Friend Const WebProviderName As String = "Galtario.Data.Web"

#Region "Providers"
        ''' <summary>
        ''' GetProvider also returns this instance for any Provider= id that starts with SQLOLEDB,
        ''' SQLNCLI or MSOLEDBSQL, whatever version follows.
        ''' </summary>
        Friend Shared ReadOnly Property SqlServerOleDbProvider As New DbProvider("Provider=SQLOLEDB", OleDbProviderName,
            DbProviderType.OleDb, DbServerType.SqlServer, OleDbFactory.Instance)
        Friend Shared ReadOnly Property SqlServerNetProvider As New DbProvider(SqlClientProviderName, SqlClientProviderName,
            DbProviderType.Net, DbServerType.SqlServer, SqlClientFactory.Instance)
        Friend Shared ReadOnly Property PostgreSqlOdbcProvider As New DbProvider("Driver={PostgreSQL Unicode}", OdbcProviderName,
            DbProviderType.Odbc, DbServerType.PostgreSQL, OdbcFactory.Instance)
        Friend Shared ReadOnly Property MariaDbOdbcProvider As New DbProvider("Driver={MariaDB Unicode}", OdbcProviderName,
            DbProviderType.Odbc, DbServerType.MySQL, OdbcFactory.Instance)
        ''' <summary>
        ''' There is no ADO.NET name or factory here, so Factory is Nothing for text connections.
        ''' </summary>
        Friend Shared ReadOnly Property TextProvider As New DbProvider("TEXT", Nothing,
            DbProviderType.Text, DbServerType.Text, Nothing)
        Friend Shared ReadOnly Property WebProvider As New DbProvider("WEB", WebProviderName,
            DbProviderType.Web, DbServerType.OData, Galtario.Data.Web.HttpDbFactory.Instance)
        ''' <summary>
        ''' The provider of a connection that names none the add-in knows.
        ''' </summary>
        Friend Shared ReadOnly Property UnknownProvider As New DbProvider(Nothing, Nothing,
            DbProviderType.Unknown, DbServerType.Unknown, Nothing)

        ''' <summary>
        ''' The lookup list. GetProvider appends each new ODBC provider it builds, so the list grows
        ''' at run time. Access that can change it goes through SyncLock on this list. The first
        ''' provider whose ID matches wins.
        ''' </summary>
        Private Shared ReadOnly _Providers As New List(Of DbProvider) From {
            SqlServerOleDbProvider, SqlServerNetProvider, PostgreSqlOdbcProvider, MariaDbOdbcProvider, TextProvider, WebProvider,
            New DbProvider("Provider=MSDAORA", OleDbProviderName, DbProviderType.OleDb, DbServerType.OracleOleDb, OleDbFactory.Instance),
            New DbProvider("Provider=ORAOLEDB", OleDbProviderName, DbProviderType.OleDb, DbServerType.OracleOleDb, OleDbFactory.Instance),
            New DbProvider("Provider=DB2OLEDB", OleDbProviderName, DbProviderType.OleDb, DbServerType.Db2, OleDbFactory.Instance),
            New DbProvider("Provider=IBMDADB2", OleDbProviderName, DbProviderType.OleDb, DbServerType.Db2, OleDbFactory.Instance)}

        ''' <summary>
        ''' The listed providers and the ODBC ones found so far (for choosing a provider).
        ''' </summary>
        Friend Shared ReadOnly Property Providers As IList(Of DbProvider)
            Get
                ' The lock covers only taking the read-only view. That view wraps the live list,
                ' so providers added later show through it.
                SyncLock _Providers
                    Return _Providers.AsReadOnly()
                End SyncLock
            End Get
        End Property
#End Region

        ''' <summary>
        ''' Finds the provider of a stored id: a listed id (an OLE DB id also with a version suffix
        ''' such as Provider=SQLOLEDB.1, and the SQL Server native clients), Driver={name} and
        ''' DSN=name for ODBC (the server kind taken from the name), or UnknownProvider.
        ''' </summary>
        Friend Shared Function GetProvider(ByVal providerId As String) As DbProvider
            ' A Nothing or empty id gives UnknownProvider rather than an exception.
            If String.IsNullOrEmpty(providerId) Then Return UnknownProvider
            Dim id = providerId.Trim()
            ' This is an exact match that ignores case, after trimming. For example, "
            ' provider=sqloledb " returns SqlServerOleDbProvider.
            For Each provider In _Providers
                If String.Equals(provider.ProviderID, id, StringComparison.OrdinalIgnoreCase) Then Return provider
            Next
            ' The id splits at its first "=". An id with no "=" that matched nothing above is
            ' unknown.
            Dim separator = id.IndexOf("="c)
            If separator < 0 Then Return UnknownProvider
            Dim key = id.Substring(0, separator).Trim()
            ' Braces are stripped, so "Driver={PostgreSQL Unicode}" gives the value "PostgreSQL
            ' Unicode".
            Dim value = id.Substring(separator + 1).Trim().Trim("{"c, "}"c)
            If String.Equals(key, "Provider", StringComparison.OrdinalIgnoreCase) Then
                If Text.RegularExpressions.Regex.IsMatch(value, "^(SQLOLEDB|SQLNCLI|MSOLEDBSQL)", Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                    Return SqlServerOleDbProvider
                End If
                ' A version suffix: Provider=MSDAORA.1
                Dim dot = value.IndexOf("."c)
                ' "Provider=MSDAORA.1" has its dot at index 7 and recurses with
                ' "Provider=MSDAORA", which is listed. The inner value has no dot, so there is at
                ' most one recursion. A dot at index 0 gives UnknownProvider.
                If dot > 0 Then Return GetProvider("Provider=" & value.Substring(0, dot))
                Return UnknownProvider
            End If
            If Not String.Equals(key, "Driver", StringComparison.OrdinalIgnoreCase) AndAlso
                Not String.Equals(key, "DSN", StringComparison.OrdinalIgnoreCase) Then Return UnknownProvider
            ' The id is rebuilt in canonical form. A three-letter key is DSN, since Driver has six
            ' letters. For example, "driver = {MariaDB Unicode}" becomes "Driver={MariaDB
            ' Unicode}" and finds the listed MariaDB provider.
            id = If(key.Length = 3, "DSN=", "Driver={") & value & If(key.Length = 3, "", "}")
            SyncLock _Providers
                For Each provider In _Providers
                    If String.Equals(provider.ProviderID, id, StringComparison.OrdinalIgnoreCase) Then Return provider
                Next
                ' The new provider is cached, so later lookups of the same driver or DSN return
                ' this same instance. Its server kind comes from the name.
                Dim result As New DbProvider(id, OdbcProviderName, DbProviderType.Odbc, GuessServerType(value), OdbcFactory.Instance)
                _Providers.Add(result)
                Return result
            End SyncLock
        End Function

        ''' <summary>
        ''' The server kind an ODBC driver or data source name tells.
        ''' </summary>
        Private Shared Function GuessServerType(ByVal name As String) As DbServerType
            ' The checks run in order and the first hit wins. "SQL Server Native Client 11.0"
            ' contains "sql server" and gives SqlServer. A name containing both "maria" and
            ' "postgre" gives PostgreSQL. Any name with "oracle" maps to OracleOleDb, even for
            ' ODBC.
            Dim lower = name.ToLowerInvariant()
            If lower.Contains("postgre") Then Return DbServerType.PostgreSQL
            If lower.Contains("maria") OrElse lower.Contains("mysql") Then Return DbServerType.MySQL
            If lower.Contains("sqlite") Then Return DbServerType.Sqlite
            If lower.Contains("sql server") OrElse lower.Contains("sql native") OrElse lower.Contains("sqlsrv") Then Return DbServerType.SqlServer
            If lower.Contains("oracle") Then Return DbServerType.OracleOleDb
            If lower.Contains("db2") Then Return DbServerType.Db2
            If lower.Contains("access") Then Return DbServerType.MSAccess
            Return DbServerType.Unknown
        End Function

    End Class

End Namespace
