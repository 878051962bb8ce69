' Builds ServiceObject instances from definitions fetched through an IResourceProvider. The root
' definition collection is loaded once on first read, and single definitions are cached by ID, so
' objects created through one instance share those lookups and that instance as their provider.
' Overloads that take data attach a JSON document under a new identity for the definition; the
' shared factory does the same without a provider.
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.ServiceModel
Imports pelnevio.todoService.Definition
Imports Newtonsoft.Json
Public Class DataModelProvider
	Implements ComponentModel.INotifyPropertyChanged

    Private _Provider As IResourceProvider

    ''' <summary>
    ''' Cache of definitions already resolved by ID, filled on demand by GetDefinition; the code
    ''' shown only adds to it.
    ''' </summary>
    Private _Definitions As New Dictionary(Of String, Definition.DefinitionObject)


    Public Event PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs) Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Token under which this provider's objects announce changes (Dirty messages); one per provider.
    ''' </summary>
    Public Property CacheToken As String = Guid.NewGuid().ToString()
    Private _Definition As Definition.DefinitionCollection
    ''' <summary>
    ''' Loaded from the provider on first read and kept after that; throws ModelException when the
    ''' instance was constructed with Nothing.
    ''' </summary>
    Public ReadOnly Property Definition As Definition.DefinitionCollection
        Get
            If _Definition Is Nothing Then
                If _Provider Is Nothing Then Throw New ModelException("ModelProvider is not ready")
                _Definition = _Provider.RootDefinition(True)
            End If
            Return _Definition
        End Get
    End Property


    Public Sub New(provider As IResourceProvider)
        _Provider = provider


    End Sub

    ''' <summary>
    ''' Checks the cache first, then takes the first item of Definition with a matching ID; an
    ''' unknown ID makes First throw InvalidOperationException, and nothing is cached.
    ''' </summary>
    Private Function GetDefinition(definitionID As String) As Definition.DefinitionObject
        If Not _Definitions.ContainsKey(definitionID) Then
            _Definitions(definitionID) = Definition.Items.First(Function(i) i.ID = definitionID)
        End If
        Return _Definitions(definitionID)
    End Function

    Public Function CreateServiceObjectNew(definitionID As String) As ServiceObject
        Return CreateServiceObjectNew(GetDefinition(definitionID))
    End Function
    Public Function CreateServiceObjectNew(definitionID As String, data As Newtonsoft.Json.Linq.JObject) As ServiceObject
        Return CreateServiceObjectNew(GetDefinition(definitionID), data)
    End Function

    ''' <summary>
    ''' Creates the object first, then gives it a document made from the data under a new identity
    ''' for the definition's ID.
    ''' </summary>
    Public Function CreateServiceObjectNew(definition As Definition.DefinitionObject, data As Newtonsoft.Json.Linq.JObject) As ServiceObject
        Dim result = CreateServiceObjectNew(definition)
        Dim docInfo As New DBItemMessages.DocumentInfo(DatabaseObjectIdentity.MakeNew(definition.ID), data)
        result.SetDoc(docInfo)
        Return result
    End Function

    Private Function CreateServiceObjectNew(definition As Definition.DefinitionObject) As ServiceObject


        Return New ServiceObject(definition, Me)

    End Function

    ''' <summary>
    ''' Objects made here have no provider and always get a document: with the data, or built from
    ''' the new identity alone when data is Nothing.
    ''' </summary>
    Public Shared Function CreateInstantServiceObject(definition As DefinitionObject, Optional data As Newtonsoft.Json.Linq.JObject = Nothing) As ServiceObject
        Dim result As New ServiceObject(definition, Nothing)
        If data IsNot Nothing Then
            result.SetDoc(New DBItemMessages.DocumentInfo(DatabaseObjectIdentity.MakeNew(definition.ID), data))
        Else
            result.SetDoc(New DBItemMessages.DocumentInfo(DatabaseObjectIdentity.MakeNew(definition.ID)))
        End If
        Return result
    End Function

End Class
