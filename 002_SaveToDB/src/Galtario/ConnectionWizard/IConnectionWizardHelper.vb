Imports Galtario.Data

Namespace Galtario.ConnectionWizard
''' <summary>
''' What the wizard asks of the workbook it runs for: servers, databases and URLs used before,
''' saved user names and passwords, and the tables whose connection can be changed.
''' </summary>
Friend Interface IConnectionWizardHelper
    Function GetServerList(ByVal server As DbServer) As ICollection(Of String)
    Function GetDatabaseList(ByVal connection As DbObjectConnection) As ICollection(Of String)
    Sub FindServerConnectionString(ByVal connection As DbObjectConnection)
    Sub FindUserPassword(ByVal connection As DbObjectConnection)
    Function GetObjectsToChangeConnection(ByVal connection As DbObjectConnection) As ICollection(Of IChangeConnectionInfo)
    Function GetUrlList() As String()
End Interface
End Namespace
