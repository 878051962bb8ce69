' Implements IResourceProvider for tests by reading the definition named test_main from
' CosmosDBResources, deserializing it into a DefinitionCollection and caching it. RootDefinition
' loads and prepares that collection on its first call and ignores useStaged. PrepareDefinition
' then sets this provider as the loader and awaits Initialize. It relies on the cached collection,
' so RootDefinition must be called first.
Imports pelnevio.todoService.Definition

Public Class TestResourceProvider
    Implements IResourceProvider

    Public ReadOnly Property DefinitionReady As Boolean = True Implements IResourceProvider.DefinitionReady

    Private _LoadedDefinition As DefinitionCollection
    Public Function RootDefinition(useStaged As Boolean) As DefinitionCollection Implements IResourceProvider.RootDefinition
        If _LoadedDefinition Is Nothing Then
            LoadDefinition()
            _LoadedDefinition.Prepare()
        End If
        Return _LoadedDefinition
    End Function

    Private Sub LoadDefinition()
        ' First throws if no definition has that name.
        Dim testDef = CosmosDBResources.Resources.GetDefinitions.First(Function(x) x.Name = "test_main").Body
        _LoadedDefinition = DefinitionBase.Deserialize(Of DefinitionCollection)(testDef)
    End Sub

    Public Function GetResourceAsync(definitionWithSource As ResourceBase) As Task(Of ResourceBase) Implements IResourceProvider.GetResourceAsync
        Throw New NotImplementedException
    End Function

    Public Async Function PrepareDefinition() As Task(Of Boolean)
        _LoadedDefinition.Loader = Me
        Return Await _LoadedDefinition.Initialize
    End Function

End Class
