Imports System.Globalization
Imports SaveToDB

Namespace Galtario.Data
''' <summary>
''' Builds the address that loads an OData entity set or function import.
''' </summary>
Friend NotInheritable Class ODataQueryBuilder
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The address of an entity set, asking for edit links, or the call of a function import with
    ''' the parameter values.
    ''' </summary>
    Friend Shared Function BuildQuery(ByVal connection As DbObjectConnection, ByVal schema As String, ByVal name As String,
                                      ByVal objectType As DbObjectType, ByVal parameters As IList(Of DbParameterInfo),
                                      ByVal values As IDictionary(Of String, Object)) As String
        Dim serviceUrl = connection.ServiceUrl.TrimEnd("/"c)
        ' Metadata of the v3 Edm library type selects v3 syntax. Any other metadata is treated as
        ' v4.
        Dim isV3 = TypeOf ODataLoader.GetMetadata(serviceUrl) Is Microsoft.Data.Edm.IEdmModel
        If objectType.IsODataFunctionImport Then
            ' Only input parameters are passed. A parameter with no entry in values is sent as
            ' null.
            Dim arguments = parameters.Where(Function(p) p.IsInputParameter).
                Select(Function(p) p.Name & "=" & FormatLiteral(If(values.ContainsKey(p.Name), values(p.Name), Nothing))).ToList()
            ' v3 passes arguments as a query string, as in "F?a=1&b='x'". It adds no "?" when
            ' there are none.
            If isV3 Then Return serviceUrl & "/" & name & If(arguments.Count = 0, "", "?" & String.Join("&", arguments))
            ' v4 puts arguments in parentheses, as in "F(a=1,b='x')". With no arguments this gives
            ' "F()".
            Return serviceUrl & "/" & name & "(" & String.Join(",", arguments) & ")"
        End If
        ' v3 and v4 spell the full-metadata JSON format differently.
        Return serviceUrl & "/" & name & "?$format=" & If(isV3, "application/json;odata=fullmetadata", "application/json;odata.metadata=full")
    End Function

    Private Shared Function FormatLiteral(ByVal value As Object) As String
        If value Is Nothing Then Return "null"
        If TypeOf value Is Boolean Then Return If(CBool(value), "true", "false")
        ' The invariant culture keeps the decimal point, so 1.5 never becomes "1,5". Other types,
        ' dates included, fall through to the quoted form.
        If TypeOf value Is Double OrElse TypeOf value Is Integer OrElse TypeOf value Is Long OrElse TypeOf value Is Decimal Then
            Return Convert.ToString(value, CultureInfo.InvariantCulture)
        End If
        ' Apostrophes are doubled, and then the whole literal is percent-escaped. O'Brien becomes
        ' 'O''Brien', which is then escaped as %27O%27%27Brien%27.
        Return Uri.EscapeDataString("'" & Convert.ToString(value, CultureInfo.InvariantCulture).Replace("'", "''") & "'")
    End Function

End Class
End Namespace
