Namespace SaveToDB

    ''' <summary>
    ''' A parameter of a routine, code, web or text object.
    ''' </summary>
    Friend Class DbParameterInfo
        Inherits DbFieldBaseInfo

        ''' <summary>
        ''' The name without a leading @ (SQL Server); _Name keeps it as stored.
        ''' </summary>
        Friend Overrides Property Name As String
            Get
                If _Name Is Nothing Then Return Nothing
                Return _Name.TrimStart("@"c)
            End Get
            Set(ByVal value As String)
                _Name = value
            End Set
        End Property

        ''' <summary>
        ''' IN, OUT or INOUT.
        ''' </summary>
        Friend Property ParameterMode As String

        Friend Overrides ReadOnly Property IsInputParameter As Boolean
            Get
                Return Not String.Equals(ParameterMode, "OUT", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        ''' <summary>
        ''' Nothing, or a value of the list when the list is fixed.
        ''' </summary>
        Friend Function CheckListValue(ByVal value As Object) As Boolean
            If value Is Nothing OrElse Not IsFixedValues OrElse Values.Count = 0 Then Return True
            For Each pair In Values
                If Object.Equals(pair.Value, value) OrElse
                    String.Equals(pair.Key, Convert.ToString(value, Globalization.CultureInfo.CurrentCulture), StringComparison.Ordinal) Then Return True
            Next
            Return False
        End Function

        Friend Sub CopyFrom(ByVal source As DbParameterInfo)
            CopyBaseFrom(source)
            ParameterMode = source.ParameterMode
        End Sub

    End Class

End Namespace
