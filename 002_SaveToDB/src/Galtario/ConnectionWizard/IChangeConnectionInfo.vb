Imports Galtario.Data

Namespace Galtario.ConnectionWizard
''' <summary>
''' A connected table the wizard offers for a change of connection; Apply marks it for the change.
''' </summary>
Friend Interface IChangeConnectionInfo
    Property Apply As Boolean
    ReadOnly Property SheetName As String
    ReadOnly Property ListObjectName As String
    ReadOnly Property Server As String
    ReadOnly Property Database As String
    ReadOnly Property UserName As String
    ReadOnly Property QueryObject As String
    Sub ChangeConnection(ByVal connection As DbObjectConnection)
End Interface
End Namespace
