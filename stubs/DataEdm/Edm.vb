' Stand-in for Microsoft.Data.Edm (OData v3 entity data model): the model types the add-in reads
' (entity containers, entity sets, entity types with their keys and properties), under the same
' names as in that library.

Namespace Microsoft.Data.Edm

    ''' <summary>An entity data model read from a service's $metadata.</summary>
    Public Interface IEdmModel
        Function EntityContainers() As IEnumerable(Of IEdmEntityContainer)
    End Interface

    Public Interface IEdmEntityContainer
        ReadOnly Property Name As String
        Function FindEntitySet(setName As String) As IEdmEntitySet
    End Interface

    Public Interface IEdmEntitySet
        ReadOnly Property Name As String
        ReadOnly Property ElementType As IEdmEntityType
    End Interface

    Public Interface IEdmEntityType
        ReadOnly Property Name As String
        ReadOnly Property [Namespace] As String
        Function Key() As IEnumerable(Of IEdmStructuralProperty)
        Function StructuralProperties() As IEnumerable(Of IEdmStructuralProperty)
    End Interface

    Public Interface IEdmStructuralProperty
        ReadOnly Property Name As String
        ReadOnly Property Type As IEdmTypeReference
    End Interface

    Public Interface IEdmTypeReference
        ''' <summary>The full name of the type, such as Edm.Int32.</summary>
        Function FullName() As String
    End Interface

End Namespace

Namespace Microsoft.Data.Edm.Validation

    Public Class EdmError
        Public Sub New(errorMessage As String)
            Me.ErrorMessage = errorMessage
        End Sub
        Public ReadOnly Property ErrorMessage As String
    End Class

End Namespace
