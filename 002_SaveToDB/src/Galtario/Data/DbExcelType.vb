Namespace Galtario.Data

    ''' <summary>
    ''' The Excel-side type of a field or parameter value.
    ''' </summary>
    Friend Enum DbExcelType
        Text
        UniqueString
        [Integer]
        DecimalNumber
        [Double]
        Currency
        [Boolean]
        [Date]
        DateTime
        Time
        Guid
    End Enum

End Namespace
