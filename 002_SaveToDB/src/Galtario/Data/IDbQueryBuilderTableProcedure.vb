Namespace Galtario.Data

    ''' <summary>
    ''' Builds one routine call or SQL code statement per table row.
    ''' </summary>
    Friend Interface IDbQueryBuilderTableProcedure

        Function GetCommand(data As Object(,), row As Integer, inverseArray As Boolean) As DbQueryCommand

    End Interface

End Namespace
