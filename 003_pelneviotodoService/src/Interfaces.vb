' Contracts for objects that expose definitions, roles, rights, root definitions and resources,
' and default values.
Imports Newtonsoft.Json.Linq
Imports System.Threading.Tasks

Public Interface IDefinitionProvider
    ReadOnly Property Definition() As Definition.DefinitionBase
End Interface

''' <summary>
''' Same as IDefinitionProvider but typed to T, so callers need no cast.
''' </summary>
Public Interface IDefinitionProvider(Of T As Definition.DefinitionBase)
    ReadOnly Property Definition() As T
End Interface

Public Interface ISubDefinitionProvider
    Inherits IDefinitionProvider
    ReadOnly Property SubDefinition() As Definition.DefinitionBase
End Interface

Public Interface IRoleProvider
    Property Roles() As String
End Interface

Public Interface IRightsProvider
    Property Rights() As IEnumerable(Of AccessRight)
End Interface

Public Interface IResourceProvider

    ReadOnly Property DefinitionReady() As Boolean

    ''' <summary>
    ''' StaticResourceProvider in this library ignores useStaged and returns one fixed collection.
    ''' </summary>
    Function RootDefinition(ByVal useStaged As Boolean) As Definition.DefinitionCollection
    Function GetResourceAsync(ByVal definitionWithSource As Definition.ResourceBase) As Task(Of Definition.ResourceBase)
End Interface

''' <summary>
''' Offers a synchronous and an asynchronous default, both as Object. IDefaultValueProviderAsync
''' below returns a JToken instead and has no synchronous form.
''' </summary>
Public Interface IDefaultValueProvider
    Function GetDefaultValue(definitionContext As Definition.DefinitionBase) As Object
    Function GetDefaultValueAsync(definitionContext As Definition.DefinitionBase) As Task(Of Object)
End Interface

Public Interface IDefaultValueProviderAsync
    Function GetDefaultValueAsync(definitionContext As Definition.DefinitionBase) As Task(Of JToken)
End Interface
