Imports System.Globalization
Imports Microsoft.Data.Edm
Imports SaveToDB

Namespace Galtario.Data
''' <summary>
''' Saves the changed rows of an OData v3 entity set (see ODataQueryBuilderTable); changes go as MERGE,
''' and Int64 and Decimal values as text, as v3 JSON writes them.
''' </summary>
Friend NotInheritable Class ODataQueryBuilderTableV3
    Inherits ODataQueryBuilderTable

    Friend Sub New(ByVal model As IEdmModel, ByVal serviceUrl As String, ByVal schema As String, ByVal name As String,
                   ByVal fields As IList(Of DbFieldInfo), ByVal fieldColumns As IDictionary(Of String, Integer),
                   ByVal loadedFieldColumns As IDictionary(Of String, Integer), ByVal isPreview As Boolean, ByVal batchMode As Boolean)
        MyBase.New(serviceUrl, name, fields, fieldColumns, loadedFieldColumns, batchMode)
        ' Each entity container is searched, and the first container that holds the set by name
        ' wins.
        Dim entitySet = model.EntityContainers().Select(Function(c) c.FindEntitySet(name)).FirstOrDefault(Function(s) s IsNot Nothing)
        ' Construction fails with a WebException when no container holds the set.
        If entitySet Is Nothing Then Throw EntitySetNotFound()
        ' Types are keyed by full Edm name, such as "Edm.Int64", which is the form FormatValue
        ' switches on.
        SetEntityType(entitySet.ElementType.StructuralProperties().ToDictionary(Function(p) p.Name, Function(p) p.Type.FullName()),
                      entitySet.ElementType.Key().Select(Function(p) p.Name))
    End Sub

    Protected Overrides ReadOnly Property UpdateMethod As String
        Get
            Return "MERGE"
        End Get
    End Property

    ''' <summary>
    ''' The base conversion runs first, so empty cells still become null and bad values still raise
    ''' format errors.
    ''' </summary>
    Protected Overrides Function FormatValue(ByVal typeName As String, ByVal value As Object) As Object
        Dim result = MyBase.FormatValue(typeName, value)
        If result Is Nothing Then Return Nothing
        Select Case typeName
            Case "Edm.Int64", "Edm.Decimal"
                ' The value stays a JSON string, so 12345678901 is sent as "12345678901".
                Return Convert.ToString(result, CultureInfo.InvariantCulture)
            Case "Edm.DateTime"
                ' The base class sends Edm.DateTime as plain text. Here it is rebuilt from the raw
                ' cell as yyyy-MM-ddTHH:mm:ss with no "Z", and Excel serial numbers go through
                ' ToDate.
                Return ToDate(value).ToString("yyyy-MM-dd\THH:mm:ss", CultureInfo.InvariantCulture)
            Case Else
                Return result
        End Select
    End Function

End Class
End Namespace
