Namespace Galtario.Data

    ''' <summary>
    ''' Builds one routine call or SQL code statement from named values.
    ''' </summary>
    Friend Interface IDbQueryBuilderProcedure

        ''' <summary>
        ''' Returns the statement as SQL text closed by ";" and a line break.
        ''' </summary>
        Function Query(values As IDictionary(Of String, Object)) As String

    End Interface

End Namespace
