' Gives the connection wizard suggestions drawn from the database-bound list objects already in
' one workbook: known server names, databases for a server and user, stored credentials, and the
' list objects that could be moved to another connection. Workbook must be set before the
' workbook-based calls, since each of them scans or searches it. When the workbook offers nothing,
' server suggestions and user names fall back to per-engine defaults. Saved URLs come from a text
' file next to the assembly instead.
Imports System.IO
Imports Galtario.Data
Imports Galtario.ConnectionWizard
Imports Microsoft.Office.Interop.Excel
Imports ListObject = Microsoft.Office.Interop.Excel.ListObject

Namespace SaveToDB

Friend Class ConnectionWizardHelper
    Implements IConnectionWizardHelper

    Friend Property Workbook As Workbook

    Friend Function GetServerList(ByVal server As DbServer) As ICollection(Of String) Implements IConnectionWizardHelper.GetServerList
        Dim l As New List(Of String)
        If server Is Nothing Then Return l
        ' A list object counts only if its provider targets an equal server and it has a non-empty
        ' server name; the list is re-sorted case-insensitively after each add so that the
        ' BinarySearch duplicate check keeps working.
        For Each sd As DbListObject In DbListObjects.GetListObjects(Workbook)
            If DbServer.Equals(server, sd.Connection.Provider.Server) AndAlso
               Not String.IsNullOrEmpty(sd.Connection.Server) AndAlso
               l.BinarySearch(sd.Connection.Server, StringComparer.OrdinalIgnoreCase) < 0 Then
                l.Add(sd.Connection.ServerDisplayName)
                l.Sort(StringComparer.OrdinalIgnoreCase)
            End If
        Next
        ' Names found in the workbook take precedence, and the defaults are added only when none
        ' matched; for example, a MySql server with no matching list objects yields just
        ' "localhost".
        If l.Count > 0 Then Return l
        Select Case server.ServerType
            Case DbServerType.SqlServer
                l.AddRange(New String() {".", ".\SQLEXPRESS", "(localdb)\v11.0"})
            Case DbServerType.MySql
                l.AddRange(New String() {"localhost"})
            Case DbServerType.PostgreSql
                l.AddRange(New String() {"localhost"})
        End Select
        Return l
    End Function

    Friend Function GetDatabaseList(ByVal connection As DbObjectConnection) As ICollection(Of String) Implements IConnectionWizardHelper.GetDatabaseList
        Dim l As New List(Of String)
        If connection Is Nothing Then Return l
        For Each sd As DbListObject In DbListObjects.GetListObjects(Workbook)
            ' A database is listed once for each name, using the list's default case-sensitive
            ' match, and only for list objects on the same server whose user name matches ignoring
            ' case.
            If DbObjectConnection.ServerEquals(connection, sd.Connection) AndAlso
                String.Equals(connection.UserName, sd.Connection.UserName, StringComparison.OrdinalIgnoreCase) AndAlso
                l.IndexOf(sd.Connection.Database) < 0 Then
                l.Add(sd.Connection.Database)
            End If
        Next
        Return l
    End Function

    Friend Sub FindServerConnectionString(ByVal connection As DbObjectConnection) Implements IConnectionWizardHelper.FindServerConnectionString
        If connection Is Nothing Then Return
        ' When the workbook holds no usable connection string for this server, MySql and
        ' PostgreSql get their usual administrator user names; SqlServer and other types are left
        ' unchanged.
        If Not DbExcelObjectTools.FindServerConnectionString(Workbook, connection) Then
            Select Case connection.Provider.Server.ServerType
                Case DbServerType.MySql
                    connection.UserName = "root"
                Case DbServerType.PostgreSql
                    connection.UserName = "postgres"
            End Select
        End If
    End Sub

    Friend Sub FindUserPassword(ByVal connection As DbObjectConnection) Implements IConnectionWizardHelper.FindUserPassword
        DbExcelObjectTools.FindUserPassword(Workbook, connection)
    End Sub

    Friend Function GetObjectsToChangeConnection(ByVal connection As DbObjectConnection) As ICollection(Of IChangeConnectionInfo) Implements IConnectionWizardHelper.GetObjectsToChangeConnection
        Dim l As New List(Of IChangeConnectionInfo)
        If connection Is Nothing Then Return l
        For Each sd As DbListObject In DbListObjects.GetListObjects(Workbook)
            ' Any list object whose provider server equals the connection's is offered, whatever
            ' its database or user is, each wrapped for the wizard.
            If DbServer.Equals(sd.Connection.Provider.Server, connection.Provider.Server) Then
                l.Add(New ChangeConnectionInfo(sd))
            End If
        Next
        Return l
    End Function

    Private Shared Function UrlCacheFileName() As String
        ' Resolves Resources\Urls.txt in the folder of the loaded assembly, turning its CodeBase
        ' URI into a local path.
        Return System.IO.Path.GetDirectoryName(New Uri(System.Reflection.Assembly.GetExecutingAssembly().CodeBase).LocalPath) & "\Resources\Urls.txt"
    End Function

    Public Function GetUrlList() As String() Implements IConnectionWizardHelper.GetUrlList
        ' read settings file in which user defined url may have been saved.
        Dim FileName As String = UrlCacheFileName()
        ' Nothing, not an empty array, means no saved URLs; it is returned both when the file is
        ' absent and when reading it raises one of the caught exceptions.
        If Not (File.Exists(FileName)) Then Return Nothing
        Try
            Return File.ReadAllLines(FileName)
        Catch ex As ArgumentException
        Catch ex As IOException
        Catch ex As UnauthorizedAccessException
        Catch ex As NotSupportedException
        Catch ex As System.Security.SecurityException
        End Try
        Return Nothing
    End Function

End Class
End Namespace
