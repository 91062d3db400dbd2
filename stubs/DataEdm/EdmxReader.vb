' Stand-in for Microsoft.Data.Edm.Csdl.EdmxReader: reads the CSDL of an OData v3 $metadata
' document (entity types with keys and properties, entity containers with entity sets).

Imports System.Xml
Imports Microsoft.Data.Edm.Validation

Namespace Microsoft.Data.Edm.Csdl

    Public NotInheritable Class EdmxReader
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Reads an edmx document; returns False, with the errors, when it holds no schema.
        ''' </summary>
        Public Shared Function TryParse(reader As XmlReader, ByRef model As IEdmModel, ByRef errors As IEnumerable(Of EdmError)) As Boolean
            model = Nothing
            Dim schemas As IList(Of XElement)
            Try
                schemas = XDocument.Load(reader).Descendants().Where(Function(e) e.Name.LocalName = "Schema").ToList()
            Catch e As XmlException
                errors = {New EdmError(e.Message)}
                Return False
            End Try
            If schemas.Count = 0 Then
                errors = {New EdmError("The document holds no schema.")}
                Return False
            End If
            Dim types As New Dictionary(Of String, EntityType)
            For Each schemaElement In schemas
                For Each element In Children(schemaElement, "EntityType")
                    Dim entityType As New EntityType(schemaElement.Attribute("Namespace").Value, element)
                    types(entityType.Namespace & "." & entityType.Name) = entityType
                Next
            Next
            model = New Model(schemas.SelectMany(Function(s) Children(s, "EntityContainer")).
                              Select(Function(element) New EntityContainer(element, types)).ToList())
            errors = New EdmError() {}
            Return True
        End Function

        Private Shared Function Children(parent As XElement, name As String) As IEnumerable(Of XElement)
            Return parent.Elements().Where(Function(e) e.Name.LocalName = name)
        End Function

        Private NotInheritable Class Model
            Implements IEdmModel
            Private ReadOnly _Containers As IList(Of IEdmEntityContainer)
            Public Sub New(containers As IList(Of EntityContainer))
                _Containers = containers.Cast(Of IEdmEntityContainer)().ToList()
            End Sub
            Public Function EntityContainers() As IEnumerable(Of IEdmEntityContainer) Implements IEdmModel.EntityContainers
                Return _Containers
            End Function
        End Class

        Private NotInheritable Class EntityContainer
            Implements IEdmEntityContainer
            Private ReadOnly _Sets As New Dictionary(Of String, IEdmEntitySet)
            Public Sub New(element As XElement, types As IDictionary(Of String, EntityType))
                Name = element.Attribute("Name").Value
                For Each setElement In Children(element, "EntitySet")
                    Dim entityType As EntityType = Nothing
                    types.TryGetValue(setElement.Attribute("EntityType").Value, entityType)
                    _Sets(setElement.Attribute("Name").Value) = New EntitySet(setElement.Attribute("Name").Value, entityType)
                Next
            End Sub
            Public ReadOnly Property Name As String Implements IEdmEntityContainer.Name
            Public Function FindEntitySet(setName As String) As IEdmEntitySet Implements IEdmEntityContainer.FindEntitySet
                Dim entitySet As IEdmEntitySet = Nothing
                _Sets.TryGetValue(setName, entitySet)
                Return entitySet
            End Function
        End Class

        Private NotInheritable Class EntitySet
            Implements IEdmEntitySet
            Public Sub New(name As String, elementType As IEdmEntityType)
                Me.Name = name
                Me.ElementType = elementType
            End Sub
            Public ReadOnly Property Name As String Implements IEdmEntitySet.Name
            Public ReadOnly Property ElementType As IEdmEntityType Implements IEdmEntitySet.ElementType
        End Class

        Private NotInheritable Class EntityType
            Implements IEdmEntityType
            Private ReadOnly _Properties As IList(Of IEdmStructuralProperty)
            Private ReadOnly _Key As IList(Of IEdmStructuralProperty)
            Public Sub New(namespaceName As String, element As XElement)
                [Namespace] = namespaceName
                Name = element.Attribute("Name").Value
                _Properties = Children(element, "Property").
                    Select(Function(p) CType(New StructuralProperty(p.Attribute("Name").Value, p.Attribute("Type").Value), IEdmStructuralProperty)).ToList()
                Dim keyNames = element.Descendants().Where(Function(e) e.Name.LocalName = "PropertyRef").Select(Function(e) e.Attribute("Name").Value).ToList()
                _Key = _Properties.Where(Function(p) keyNames.Contains(p.Name)).ToList()
            End Sub
            Public ReadOnly Property Name As String Implements IEdmEntityType.Name
            Public ReadOnly Property [Namespace] As String Implements IEdmEntityType.Namespace
            Public Function Key() As IEnumerable(Of IEdmStructuralProperty) Implements IEdmEntityType.Key
                Return _Key
            End Function
            Public Function StructuralProperties() As IEnumerable(Of IEdmStructuralProperty) Implements IEdmEntityType.StructuralProperties
                Return _Properties
            End Function
        End Class

        Private NotInheritable Class StructuralProperty
            Implements IEdmStructuralProperty, IEdmTypeReference
            Private ReadOnly _TypeName As String
            Public Sub New(name As String, typeName As String)
                Me.Name = name
                _TypeName = typeName
            End Sub
            Public ReadOnly Property Name As String Implements IEdmStructuralProperty.Name
            Public ReadOnly Property Type As IEdmTypeReference Implements IEdmStructuralProperty.Type
                Get
                    Return Me
                End Get
            End Property
            Public Function FullName() As String Implements IEdmTypeReference.FullName
                Return _TypeName
            End Function
        End Class

    End Class

End Namespace
