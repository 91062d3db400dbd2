Imports System.Data.Common
Imports System.IO
Imports System.Net
Imports System.Xml
Imports Galtario.Data.Web
Imports Galtario.WebAuth

Namespace Galtario.Data
''' <summary>
''' Reads the models of OData services and sends their requests with the credentials kept for the
''' service. A v4 service gives a Microsoft.OData.Edm model; a v1-v3 service a Microsoft.Data.Edm
''' model.
''' </summary>
Friend NotInheritable Class ODataLoader
    Private Sub New()
    End Sub

    Private Shared ReadOnly Models As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly BatchModes As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' The model of the service, read once from its $metadata, or Nothing when the address is
    ''' no OData service.
    ''' </summary>
    Friend Shared Function GetMetadata(ByVal serviceUrl As String) As Object
        If String.IsNullOrEmpty(serviceUrl) Then Return Nothing
        serviceUrl = serviceUrl.TrimEnd("/"c)
        Dim model As Object = Nothing
        If Models.TryGetValue(serviceUrl, model) Then Return model

        Dim status As Integer
        Dim text As String
        Try
            text = Send(serviceUrl, "GET", serviceUrl & "/$metadata", Nothing, Nothing, status)
        Catch e As WebException
            Return Nothing
        Catch e As UriFormatException
            Return Nothing
        End Try
        If status <> 200 OrElse Not text.Contains("Edmx") Then Return Nothing

        Try
            Dim version = XDocument.Parse(text).Root.Attribute("Version")
            Using reader = XmlReader.Create(New StringReader(text))
                If version IsNot Nothing AndAlso version.Value.StartsWith("4", StringComparison.Ordinal) Then
                    Dim v4 As Microsoft.OData.Edm.IEdmModel = Nothing
                    Dim v4Errors As IEnumerable(Of Microsoft.OData.Edm.Validation.EdmError) = Nothing
                    If Microsoft.OData.Edm.Csdl.CsdlReader.TryParse(reader, v4, v4Errors) Then model = v4
                Else
                    Dim v3 As Microsoft.Data.Edm.IEdmModel = Nothing
                    Dim v3Errors As IEnumerable(Of Microsoft.Data.Edm.Validation.EdmError) = Nothing
                    If Microsoft.Data.Edm.Csdl.EdmxReader.TryParse(reader, v3, v3Errors) Then model = v3
                End If
            End Using
        Catch e As XmlException
            Return Nothing
        End Try
        If model IsNot Nothing Then Models(serviceUrl) = model
        Return model
    End Function

    ''' <summary>
    ''' Whether changes go to the service in one $batch request. On by default; a save whose batch
    ''' fails switches it off for the service.
    ''' </summary>
    Friend Shared Property BatchMode(ByVal serviceUrl As String) As Boolean
        Get
            Dim value As Boolean
            Return Not BatchModes.TryGetValue(serviceUrl, value) OrElse value
        End Get
        Set(ByVal value As Boolean)
            BatchModes(serviceUrl) = value
        End Set
    End Property

    ''' <summary>
    ''' Sends one request to the service with its stored credentials ("User ID=...;Password=...")
    ''' and returns the answer's text; status gets the HTTP status.
    ''' </summary>
    Friend Shared Function Send(ByVal serviceUrl As String, ByVal method As String, ByVal url As String,
                                ByVal contentType As String, ByVal body As String, ByRef status As Integer) As String
        Dim credentials As New DbConnectionStringBuilder()
        credentials.ConnectionString = WebAuthClient.GetServiceAuthData(serviceUrl)
        Dim user As Object = Nothing
        Dim password As Object = Nothing
        credentials.TryGetValue("User ID", user)
        credentials.TryGetValue("Password", password)
        Dim responseType As String = Nothing
        Return HttpDataLoader.Request(method, url, If(contentType, "application/json"), body,
                                      CStr(user), CStr(password), DbSqlConnect.CommandTimeout, status, responseType)
    End Function

End Class
End Namespace
