Namespace Galtario.WebData

    ''' <summary>
    ''' A read-only two-dimensional table of values. Bounds are -1 when the table is empty.
    ''' </summary>
    Friend Interface IObjectTable

        ReadOnly Property FirstRow As Integer

        ReadOnly Property FirstColumn As Integer

        ReadOnly Property LastRow As Integer

        ReadOnly Property LastColumn As Integer

        Function GetValue(row As Integer, column As Integer) As Object

    End Interface

End Namespace
