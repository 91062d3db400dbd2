Namespace Galtario.Data

    ''' <summary>
    ''' The kind of data access a provider uses.
    ''' </summary>
    Friend Enum DbProviderType
        Unknown
        Excel
        OleDb
        Odbc
        Net
        Text
        Web
    End Enum

End Namespace
