Namespace Galtario.Data

    ''' <summary>
    ''' The description of a database object that a query list saves and loads.
    ''' </summary>
    Friend Interface IDbObjectInfo
        Property ObjectSchema As String
        Property ObjectName As String
        ReadOnly Property ObjectType As DbObjectType
        Property ObjectCode As String
        Property InsertProcedure As String
        Property UpdateProcedure As String
        Property DeleteProcedure As String
        Property EditProcedureType As String
        Property TranslatedName As String
        Property TranslatedDescription As String
        Property TranslatedComment As String
    End Interface

End Namespace
