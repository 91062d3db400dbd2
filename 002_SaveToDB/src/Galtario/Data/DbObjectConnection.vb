Imports System.Data.Common
Imports System.IO

Namespace Galtario.Data

    ''' <summary>
    ''' The connection of one object. It parses and rebuilds Excel's connection text (OLEDB;…,
    ''' ODBC;…, URL;…, TEXT;…, or an ADO.NET provider name and its string) and gives the provider,
    ''' server, database or file, credentials, the storage keys and the web data of the object.
    ''' Values it does not know are kept as they were.
    ''' </summary>
    Friend Class DbObjectConnection

        Private _Pairs As New List(Of KeyValuePair(Of String, String))
        ''' <summary>
        ''' The prefix (OLEDB;, ODBC;) of a connection text whose provider is unknown.
        ''' </summary>
        Private _UnknownPrefix As String

        ''' <param name="currentDirectory">The folder relative file names start from (the workbook's).</param>
        Friend Sub New(ByVal currentDirectory As String)
            _CurrentDirectory = currentDirectory
        End Sub

        Friend ReadOnly Property CurrentDirectory As String

#Region "Provider and connection strings"
        Private _Provider As DbProvider = DbProviders.UnknownProvider
        ''' <summary>
        ''' Setting another provider keeps server, database, file and credentials, written with
        ''' the new provider's keys; other values are dropped.
        ''' </summary>
        Friend Property Provider As DbProvider
            Get
                Return _Provider
            End Get
            Set(ByVal value As DbProvider)
                If value Is Nothing Then value = DbProviders.UnknownProvider
                If value Is _Provider Then Return
                Dim oldServer = Server
                Dim oldDatabase = Database
                Dim oldFileName = FileName
                Dim oldUserName = UserName
                Dim oldPassword = Password
                Dim oldIntegratedSecurity = IntegratedSecurity
                _Provider = value
                _Pairs = New List(Of KeyValuePair(Of String, String))
                Dim id = value.ProviderID
                If value.ProviderType = DbProviderType.OleDb OrElse value.ProviderType = DbProviderType.Odbc Then
                    Dim separator = id.IndexOf("="c)
                    _Pairs.Add(New KeyValuePair(Of String, String)(id.Substring(0, separator), id.Substring(separator + 1)))
                End If
                If IsFileDatabase Then
                    FileName = If(oldFileName, oldDatabase)
                Else
                    Server = oldServer
                    Database = oldDatabase
                End If
                If value.ProviderType = DbProviderType.Text Then _FileName = oldFileName
                UserName = oldUserName
                Password = oldPassword
                IntegratedSecurity = oldIntegratedSecurity
            End Set
        End Property

        Private ReadOnly Property IsOdbc As Boolean
            Get
                Return _Provider.ProviderType = DbProviderType.Odbc
            End Get
        End Property

        ''' <summary>
        ''' Web data and text files have no credentials in the connection string.
        ''' </summary>
        Private ReadOnly Property IsWebOrText As Boolean
            Get
                Return _Provider.ProviderType = DbProviderType.Web OrElse _Provider.ProviderType = DbProviderType.Text
            End Get
        End Property

        ''' <summary>
        ''' SQLite and Access keep their file in the database value.
        ''' </summary>
        Private ReadOnly Property IsFileDatabase As Boolean
            Get
                Return _Provider.Server.IsFileNameSupported AndAlso Not _Provider.Server.IsText
            End Get
        End Property

        ''' <summary>
        ''' The connection text of an Excel query table: OLEDB;… or ODBC;…, URL;service for web
        ''' data, TEXT;file for text files, otherwise the ADO.NET provider name, a semicolon and
        ''' the connection string.
        ''' </summary>
        Friend Property ExcelConnectionString As String
            Get
                Select Case _Provider.ProviderType
                    Case DbProviderType.OleDb
                        Return "OLEDB;" & DbConnectionStrings.Build(_Pairs, False)
                    Case DbProviderType.Odbc
                        Return "ODBC;" & DbConnectionStrings.Build(_Pairs, True)
                    Case DbProviderType.Net
                        Return _Provider.ProviderName & ";" & DbConnectionStrings.Build(_Pairs, False)
                    Case DbProviderType.Web
                        Return "URL;" & ServiceUrl
                    Case DbProviderType.Text
                        Return "TEXT;" & FileName & If(String.IsNullOrEmpty(CodePage), "", ";CodePage=" & CodePage)
                    Case Else
                        If _Pairs.Count = 0 Then Return Nothing
                        Return _UnknownPrefix & DbConnectionStrings.Build(_Pairs, _UnknownPrefix = "ODBC;")
                End Select
            End Get
            Set(ByVal value As String)
                _Pairs = New List(Of KeyValuePair(Of String, String))
                _Provider = DbProviders.UnknownProvider
                _UnknownPrefix = Nothing
                If String.IsNullOrEmpty(value) Then Return
                If value.StartsWith("URL;", StringComparison.OrdinalIgnoreCase) Then
                    _Provider = DbProviders.WebProvider
                    ServiceUrl = value.Substring(4)
                    Return
                End If
                If value.StartsWith("TEXT;", StringComparison.OrdinalIgnoreCase) Then
                    _Provider = DbProviders.TextProvider
                    Dim text = value.Substring(5)
                    Dim codePageIndex = text.IndexOf(";CodePage=", StringComparison.OrdinalIgnoreCase)
                    If codePageIndex >= 0 Then
                        CodePage = text.Substring(codePageIndex + 10)
                        text = text.Substring(0, codePageIndex)
                    End If
                    _FileName = text
                    Return
                End If
                Dim prefix As String = Nothing
                Dim pairs = DbConnectionStrings.Parse(value, prefix)
                _UnknownPrefix = prefix
                Select Case prefix.ToUpperInvariant()
                    Case "OLEDB;"
                        SetConnectionString(DbProviders.OleDbProviderName, pairs)
                    Case "ODBC;"
                        SetConnectionString(DbProviders.OdbcProviderName, pairs)
                    Case ""
                        If DbConnectionStrings.IndexOfKey(pairs, {"Provider"}) >= 0 Then
                            SetConnectionString(DbProviders.OleDbProviderName, pairs)
                        ElseIf DbConnectionStrings.IndexOfKey(pairs, {"Driver", "DSN"}) >= 0 Then
                            SetConnectionString(DbProviders.OdbcProviderName, pairs)
                        Else
                            _Pairs = pairs
                        End If
                    Case Else
                        SetConnectionString(prefix.TrimEnd(";"c).Trim(), pairs)
                End Select
            End Set
        End Property

        ''' <summary>
        ''' The ADO.NET connection string of the provider (for web data Url, RootPath, Pages; for
        ''' text files File, CodePage).
        ''' </summary>
        Friend ReadOnly Property ConnectionString As String
            Get
                Select Case _Provider.ProviderType
                    Case DbProviderType.Web
                        Dim pairs As New List(Of KeyValuePair(Of String, String))
                        DbConnectionStrings.SetValue(pairs, {"Url"}, "Url", ServiceUrl)
                        DbConnectionStrings.SetValue(pairs, {"RootPath"}, "RootPath", RootPath)
                        DbConnectionStrings.SetValue(pairs, {"Pages"}, "Pages", If(Pages > 1, CStr(Pages), Nothing))
                        Return DbConnectionStrings.Build(pairs, False)
                    Case DbProviderType.Text
                        Dim pairs As New List(Of KeyValuePair(Of String, String))
                        DbConnectionStrings.SetValue(pairs, {"File"}, "File", FullFileName)
                        DbConnectionStrings.SetValue(pairs, {"CodePage"}, "CodePage", CodePage)
                        Return DbConnectionStrings.Build(pairs, False)
                    Case Else
                        Return DbConnectionStrings.Build(_Pairs, IsOdbc)
                End Select
            End Get
        End Property

        ''' <summary>
        ''' The connection string of a database connection, Nothing for web data, text files and
        ''' empty connections.
        ''' </summary>
        Friend ReadOnly Property DatabaseConnectionString As String
            Get
                If Not _Provider.Server.IsSqlDB OrElse _Pairs.Count = 0 Then Return Nothing
                Return ConnectionString
            End Get
        End Property

        ''' <summary>
        ''' Takes an ADO.NET provider name (System.Data.Odbc, System.Data.OleDb,
        ''' System.Data.SqlClient, Galtario.Data.Web) and its connection string. The ODBC driver or
        ''' DSN and the OLE DB Provider value choose the provider; an unknown name gives
        ''' UnknownProvider.
        ''' </summary>
        Friend Sub SetConnectionString(ByVal providerName As String, ByVal connectionString As String)
            _Pairs = New List(Of KeyValuePair(Of String, String))
            _Provider = DbProviders.UnknownProvider
            _UnknownPrefix = Nothing
            SetConnectionString(providerName, DbConnectionStrings.Parse(connectionString))
        End Sub

        Private Sub SetConnectionString(ByVal providerName As String, ByVal pairs As List(Of KeyValuePair(Of String, String)))
            _Pairs = pairs
            Select Case providerName
                Case DbProviders.OleDbProviderName
                    _Provider = DbProviders.GetProvider("Provider=" & DbConnectionStrings.GetValue(pairs, {"Provider"}))
                Case DbProviders.OdbcProviderName
                    Dim dsn = DbConnectionStrings.GetValue(pairs, {"DSN"})
                    _Provider = If(String.IsNullOrEmpty(dsn),
                        DbProviders.GetProvider("Driver={" & DbConnectionStrings.GetValue(pairs, {"Driver"}) & "}"),
                        DbProviders.GetProvider("DSN=" & dsn))
                Case DbProviders.SqlClientProviderName
                    _Provider = DbProviders.SqlServerNetProvider
                Case DbProviders.WebProviderName
                    _Provider = DbProviders.WebProvider
                    ServiceUrl = DbConnectionStrings.GetValue(pairs, {"Url"})
                    RootPath = DbConnectionStrings.GetValue(pairs, {"RootPath"})
                    _Pairs = New List(Of KeyValuePair(Of String, String))
                Case Else
                    _Provider = DbProviders.UnknownProvider
            End Select
        End Sub

        ''' <summary>
        ''' A new, closed ADO.NET connection of the provider with this connection's string.
        ''' </summary>
        Friend Function CreateConnection() As DbConnection
            If _Provider.Factory Is Nothing Then
                Throw New NotSupportedException(String.Format(Globalization.CultureInfo.InvariantCulture,
                    "The provider {0} has no ADO.NET provider here.", If(_Provider.ProviderID, "(unknown)")))
            End If
            Dim connection = _Provider.Factory.CreateConnection()
            connection.ConnectionString = ConnectionString
            Return connection
        End Function
#End Region

#Region "Server, database, file and credentials"
        Friend Property Server As String
            Get
                If IsFileDatabase OrElse _Provider.Server.IsText Then Return Nothing
                Return DbConnectionStrings.GetValue(_Pairs, DbConnectionStrings.ServerKeys)
            End Get
            Set(ByVal value As String)
                If IsFileDatabase OrElse _Provider.Server.IsText Then Return
                DbConnectionStrings.SetValue(_Pairs, DbConnectionStrings.ServerKeys, If(IsOdbc, "SERVER", "Data Source"), value)
            End Set
        End Property

        ''' <summary>
        ''' The server, or the data source name of an ODBC DSN without a server.
        ''' </summary>
        Friend ReadOnly Property ServerDisplayName As String
            Get
                Dim value = Server
                If String.IsNullOrEmpty(value) Then value = DbConnectionStrings.GetValue(_Pairs, {"DSN"})
                Return value
            End Get
        End Property

        Friend Property Database As String
            Get
                If IsFileDatabase OrElse _Provider.Server.IsText Then Return Nothing
                Return DbConnectionStrings.GetValue(_Pairs, DbConnectionStrings.DatabaseKeys)
            End Get
            Set(ByVal value As String)
                If IsFileDatabase OrElse _Provider.Server.IsText Then Return
                DbConnectionStrings.SetValue(_Pairs, DbConnectionStrings.DatabaseKeys, If(IsOdbc, "DATABASE", "Initial Catalog"), value)
            End Set
        End Property

        Private _FileName As String
        ''' <summary>
        ''' The file of a text source or of a file database, as written (maybe relative).
        ''' </summary>
        Friend Property FileName As String
            Get
                If IsFileDatabase Then
                    Return DbConnectionStrings.GetValue(_Pairs, If(IsOdbc, DbConnectionStrings.DatabaseKeys, {"Data Source"}))
                End If
                Return _FileName
            End Get
            Set(ByVal value As String)
                If IsFileDatabase Then
                    DbConnectionStrings.SetValue(_Pairs, If(IsOdbc, DbConnectionStrings.DatabaseKeys, {"Data Source"}),
                                                 If(IsOdbc, "Database", "Data Source"), value)
                Else
                    _FileName = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' The file name resolved against CurrentDirectory.
        ''' </summary>
        Friend ReadOnly Property FullFileName As String
            Get
                Dim value = FileName
                If String.IsNullOrEmpty(value) OrElse String.IsNullOrEmpty(CurrentDirectory) Then Return value
                Try
                    If Path.IsPathRooted(value) Then Return value
                    Return Path.GetFullPath(Path.Combine(CurrentDirectory, value))
                Catch e As ArgumentException
                    Return value
                End Try
            End Get
        End Property

        Friend ReadOnly Property DatabaseOrFileName As String
            Get
                Return If(_Provider.Server.IsFileNameSupported, FileName, Database)
            End Get
        End Property

        ''' <summary>
        ''' The code page of a text file.
        ''' </summary>
        Friend Property CodePage As String

        Friend Property UserName As String
            Get
                Return DbConnectionStrings.GetValue(_Pairs, DbConnectionStrings.UserNameKeys)
            End Get
            Set(ByVal value As String)
                If IsWebOrText Then Return
                DbConnectionStrings.SetValue(_Pairs, DbConnectionStrings.UserNameKeys, If(IsOdbc, "UID", "User ID"), value)
            End Set
        End Property

        Friend Property Password As String
            Get
                Return DbConnectionStrings.GetValue(_Pairs, DbConnectionStrings.PasswordKeys)
            End Get
            Set(ByVal value As String)
                If IsWebOrText Then Return
                DbConnectionStrings.SetValue(_Pairs, DbConnectionStrings.PasswordKeys, If(IsOdbc, "PWD", "Password"), value)
            End Set
        End Property

        ''' <summary>
        ''' Integrated Security=SSPI (OLE DB), True (SqlClient) or Trusted_Connection=Yes (ODBC).
        ''' </summary>
        Friend Property IntegratedSecurity As Boolean
            Get
                Select Case If(DbConnectionStrings.GetValue(_Pairs, DbConnectionStrings.IntegratedSecurityKeys), "").ToUpperInvariant()
                    Case "SSPI", "TRUE", "YES"
                        Return True
                    Case Else
                        Return False
                End Select
            End Get
            Set(ByVal value As Boolean)
                If IsWebOrText Then Return
                Dim text As String = Nothing
                If value Then
                    text = If(IsOdbc, "Yes", If(_Provider.ProviderType = DbProviderType.Net, "True", "SSPI"))
                End If
                DbConnectionStrings.SetValue(_Pairs, DbConnectionStrings.IntegratedSecurityKeys,
                                             If(IsOdbc, "Trusted_Connection", "Integrated Security"), text)
            End Set
        End Property

        ''' <summary>
        ''' The server is this computer (or the database a file, or the web service on it).
        ''' </summary>
        Friend ReadOnly Property IsLocalhost As Boolean
            Get
                If _Provider.Server.IsFileNameSupported Then Return True
                Dim host As String
                If _Provider.Server.IsOData Then
                    Dim url As Uri = Nothing
                    If Not Uri.TryCreate(ServiceUrl, UriKind.Absolute, url) Then Return False
                    host = url.Host
                Else
                    host = Server
                End If
                If String.IsNullOrEmpty(host) Then Return False
                ' Instance names and ports: .\SQLEXPRESS, localhost,1433, 127.0.0.1:5432
                host = host.Trim().Split("\"c, ","c)(0)
                If host.Count(Function(c) c = ":"c) = 1 Then host = host.Substring(0, host.IndexOf(":"c))
                Select Case host.ToLowerInvariant()
                    Case ".", "(local)", "(localdb)", "localhost", "127.0.0.1", "::1", "[::1]", "tcp:localhost", "tcp:127.0.0.1"
                        Return True
                End Select
                Return String.Equals(host, Environment.MachineName, StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        ''' <summary>
        ''' A known server, a server (or DSN) name, and integrated security or a user name.
        ''' </summary>
        Friend ReadOnly Property IsServerCredentialsOk As Boolean
            Get
                If Not _Provider.Server.IsSqlDB Then Return _Provider.Server.IsSaveToDB
                If IsFileDatabase Then Return True
                Return Not String.IsNullOrEmpty(ServerDisplayName) AndAlso
                    (IntegratedSecurity OrElse Not String.IsNullOrEmpty(UserName))
            End Get
        End Property

        ''' <summary>
        ''' As IsServerCredentialsOk, and the database or file is named.
        ''' </summary>
        Friend ReadOnly Property IsDatabaseCredentialsOk As Boolean
            Get
                If Not IsServerCredentialsOk Then Return False
                If _Provider.Server.IsDatabaseSupported Then Return Not String.IsNullOrEmpty(Database)
                If _Provider.Server.IsFileNameSupported Then Return Not String.IsNullOrEmpty(FileName)
                Return True
            End Get
        End Property

        ''' <summary>
        ''' A SQL Server OLE DB connection may be run through SqlClient.
        ''' </summary>
        Friend Property AllowChangeSqlOleDbToNet As Boolean = True
#End Region

#Region "Web data"
        ''' <summary>
        ''' User name and password of the connection or web service.
        ''' </summary>
        Friend Property AuthData As String
        Friend Property ServiceUrl As String
        Friend Property RootPath As String
        Friend Property Pages As Integer = 1
#End Region

#Region "Keys"
        ''' <summary>
        ''' The server part of storage keys: the server alone for SQL Server over OLE DB, otherwise
        ''' the server type, a dot, and the server (DSN=name for a data source, the service URL for
        ''' web data).
        ''' </summary>
        Friend ReadOnly Property ServerKey As String
            Get
                If _Provider Is DbProviders.SqlServerOleDbProvider Then Return Server
                Dim value As String
                If _Provider.Server.IsOData Then
                    value = ServiceUrl
                ElseIf Not String.IsNullOrEmpty(Server) Then
                    value = Server
                Else
                    Dim dsn = DbConnectionStrings.GetValue(_Pairs, {"DSN"})
                    value = If(String.IsNullOrEmpty(dsn), Nothing, "DSN=" & dsn)
                End If
                Return _Provider.Server.ServerType.ToString() & "." & value
            End Get
        End Property

        ''' <summary>
        ''' The database (or file) part of storage keys, in quotes when it has a dot.
        ''' </summary>
        Friend ReadOnly Property DatabaseKey As String
            Get
                Dim value = DatabaseOrFileName
                If value IsNot Nothing AndAlso value.Contains(".") Then Return """" & value & """"
                Return value
            End Get
        End Property

        Friend ReadOnly Property ServerDatabaseKey As String
            Get
                Return ServerKey & "." & DatabaseKey
            End Get
        End Property

        ''' <summary>
        ''' The table format queries of the database, cached.
        ''' </summary>
        Friend Property DbFormatLoadQuery As String
        Friend Property DbFormatSaveQuery As String
#End Region

#Region "Compare"
        ''' <summary>
        ''' Same server kind and server key, without regard to case.
        ''' </summary>
        Friend Shared Function ServerEquals(ByVal a As DbObjectConnection, ByVal b As DbObjectConnection) As Boolean
            If a Is Nothing OrElse b Is Nothing Then Return a Is b
            Return DbServer.Equals(a.Provider.Server, b.Provider.Server) AndAlso
                String.Equals(a.ServerKey, b.ServerKey, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' The same server and database.
        ''' </summary>
        Friend Shared Function DatabaseEquals(ByVal a As DbObjectConnection, ByVal b As DbObjectConnection) As Boolean
            If a Is Nothing OrElse b Is Nothing Then Return a Is b
            Return ServerEquals(a, b) AndAlso String.Equals(a.DatabaseKey, b.DatabaseKey, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' The same database, reached the same way: provider, user and integrated security.
        ''' </summary>
        Friend Shared Function ConnectionEquals(ByVal a As DbObjectConnection, ByVal b As DbObjectConnection) As Boolean
            If a Is Nothing OrElse b Is Nothing Then Return a Is b
            Return DatabaseEquals(a, b) AndAlso a.Provider Is b.Provider AndAlso
                String.Equals(a.UserName, b.UserName, StringComparison.OrdinalIgnoreCase) AndAlso
                a.IntegratedSecurity = b.IntegratedSecurity
        End Function
#End Region

    End Class

End Namespace
