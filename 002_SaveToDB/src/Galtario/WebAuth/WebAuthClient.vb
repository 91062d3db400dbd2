Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Galtario.Data

Namespace Galtario.WebAuth
''' <summary>
''' Finds the service root of a web address and keeps the credentials ("auth data") of each web
''' address. Credentials set for the session live in memory; persisted ones are also written to
''' the user's store file, protected with the Data Protection API for the current user.
''' </summary>
Friend NotInheritable Class WebAuthClient
    Private Sub New()
    End Sub

    Private Shared ReadOnly ServiceUrls As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private Shared _AuthData As Dictionary(Of String, String)
    Private Shared ReadOnly _PersistedUrls As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Private Shared ReadOnly Property StoreFileName As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "SaveToDB", "WebAuth.dat")
        End Get
    End Property

    ''' <summary>
    ''' The OData service root that the address belongs to: the address itself or its nearest
    ''' parent path whose $metadata is an OData model. An address of no OData service gives the
    ''' root of its site ("http://host:port/").
    ''' </summary>
    Friend Shared Function DiscoverServiceUrl(ByVal url As String) As String
        If String.IsNullOrEmpty(url) Then Return url
        Dim serviceUrl As String = Nothing
        If ServiceUrls.TryGetValue(url, serviceUrl) Then Return serviceUrl
        Dim address As New Uri(url)
        Dim candidate = address.GetLeftPart(UriPartial.Path).TrimEnd("/"c)
        Dim root = address.GetLeftPart(UriPartial.Authority)
        serviceUrl = root & "/"
        While candidate.Length > root.Length
            If ODataLoader.GetMetadata(candidate) IsNot Nothing Then
                serviceUrl = candidate
                Exit While
            End If
            candidate = candidate.Substring(0, candidate.LastIndexOf("/"c))
        End While
        ServiceUrls(url) = serviceUrl
        Return serviceUrl
    End Function

    ''' <summary>
    ''' The credentials kept for the address, or Nothing.
    ''' </summary>
    Friend Shared Function GetServiceAuthData(ByVal url As String) As String
        If String.IsNullOrEmpty(url) Then Return Nothing
        Dim authData As String = Nothing
        Store.TryGetValue(url.TrimEnd("/"c), authData)
        Return authData
    End Function

    ''' <summary>
    ''' Keeps the credentials of the address; empty credentials remove them. With persist, they
    ''' are also kept in the user's store file for later sessions.
    ''' </summary>
    Friend Shared Sub SetServiceAuthData(ByVal url As String, ByVal authData As String, ByVal persist As Boolean)
        If String.IsNullOrEmpty(url) Then Return
        Dim key = url.TrimEnd("/"c)
        If String.IsNullOrEmpty(authData) Then
            Store.Remove(key)
        Else
            Store(key) = authData
        End If
        If persist OrElse _PersistedUrls.Contains(key) Then
            If persist AndAlso Not String.IsNullOrEmpty(authData) Then _PersistedUrls.Add(key) Else _PersistedUrls.Remove(key)
            SaveStore()
        End If
    End Sub

#Region "Store file"

    ''' <summary>
    ''' The credentials by address, read from the store file at first use.
    ''' </summary>
    Private Shared ReadOnly Property Store As Dictionary(Of String, String)
        Get
            If _AuthData Is Nothing Then
                _AuthData = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                Try
                    If File.Exists(StoreFileName) Then
                        Dim text = Encoding.UTF8.GetString(ProtectedData.Unprotect(File.ReadAllBytes(StoreFileName), Nothing, DataProtectionScope.CurrentUser))
                        For Each line In text.Split(New String() {vbLf}, StringSplitOptions.RemoveEmptyEntries)
                            Dim parts = line.Split(New Char() {vbTab(0)}, 2)
                            _AuthData(parts(0)) = parts(1)
                            _PersistedUrls.Add(parts(0))
                        Next
                    End If
                Catch e As CryptographicException
                    ' A store of another user or machine is not readable: start empty.
                Catch e As IOException
                End Try
            End If
            Return _AuthData
        End Get
    End Property

    Private Shared Sub SaveStore()
        Dim text As New StringBuilder()
        For Each key In _PersistedUrls
            text.Append(key).Append(vbTab).Append(_AuthData(key)).Append(vbLf)
        Next
        Directory.CreateDirectory(Path.GetDirectoryName(StoreFileName))
        File.WriteAllBytes(StoreFileName, ProtectedData.Protect(Encoding.UTF8.GetBytes(text.ToString()), Nothing, DataProtectionScope.CurrentUser))
    End Sub

#End Region

End Class
End Namespace
