Imports Microsoft.OData.Edm
Imports SaveToDB

Namespace Galtario.Data
''' <summary>
''' Saves the changed rows of an OData v4 entity set (see ODataQueryBuilderTable); changes go as PATCH.
''' </summary>
Friend NotInheritable Class ODataQueryBuilderTableV4
    Inherits ODataQueryBuilderTable

    Friend Sub New(ByVal model As IEdmModel, ByVal serviceUrl As String, ByVal schema As String, ByVal name As String,
                   ByVal fields As IList(Of DbFieldInfo), ByVal fieldColumns As IDictionary(Of String, Integer),
                   ByVal loadedFieldColumns As IDictionary(Of String, Integer), ByVal isPreview As Boolean, ByVal batchMode As Boolean)
        MyBase.New(serviceUrl, name, fields, fieldColumns, loadedFieldColumns, batchMode)
        ' The If guards a model that has no entity container. That case and an unknown set name
        ' both end in EntitySetNotFound.
        Dim entitySet = If(model.EntityContainer Is Nothing, Nothing, model.EntityContainer.FindEntitySet(name))
        If entitySet Is Nothing Then Throw EntitySetNotFound()
        ' The set's element type supplies both the property types and the key names given to
        ' SetEntityType.
        Dim entityType = entitySet.EntityType()
        SetEntityType(entityType.StructuralProperties().ToDictionary(Function(p) p.Name, Function(p) p.Type.FullName()),
                      entityType.Key().Select(Function(p) p.Name))
    End Sub

    Protected Overrides ReadOnly Property UpdateMethod As String
        Get
            ' Updates go to each row's edit link with this method.
            Return "PATCH"
        End Get
    End Property

End Class
End Namespace
