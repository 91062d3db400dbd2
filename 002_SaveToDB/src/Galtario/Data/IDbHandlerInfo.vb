Namespace Galtario.Data

    ''' <summary>
    ''' An event handler row: the object and column it belongs to, the event, and the handler
    ''' object that runs.
    ''' </summary>
    Friend Interface IDbHandlerInfo
        Property ObjectSchema As String
        Property ObjectName As String
        Property ColumnName As String
        Property EventName As String
        Property TargetSheet As String
        Property MenuOrder As String
        Property EditParameters As String
        Property HandlerSchema As String
        Property HandlerName As String
        Property HandlerCode As String
        Property TranslatedHandlerName As String
        Property TranslatedHandlerDescription As String
        Property TranslatedHandlerComment As String
        ReadOnly Property HandlerType As DbObjectType
    End Interface

End Namespace
