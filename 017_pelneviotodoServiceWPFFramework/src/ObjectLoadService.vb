' Builds service objects and view collections from Cosmos DB documents and keeps an in-process
' cache of collections. CreateServiceObjectFromDocument turns one stored document into a
' ServiceObject bound to its definition. GetAllByDefinition builds a query on the definition ID
' and, when caching is on, passes it to a helper that reuses a collection from MemoryCache.Default
' for up to an hour.
Imports System.Reactive.Subjects
Imports pelnevio.Common.DBAccess
Imports pelnevio.Common.Utilities.Interfaces
Imports pelnevio.todoService.ServiceModel
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.todoService.WPFFramework.ViewModel
Imports pelnevio.todoService.Common

Public Class ObjectLoadService
#Region "MemoryCache"
    Private Const MCR_COLLECTIONS As String = "ViewCollections"
#End Region


    Public Shared Function CreateServiceObjectFromDocument(item As Microsoft.Azure.Documents.Document) As ServiceModel.ServiceObject
        Dim docInfo = CosmosDBAccessProvider.DocInfoFromDocument(item)
        ' The definition ID stored in the document selects the definition; DirectCast throws if
        ' the model provider's definition is not a DefinitionWithItems.
        Dim ret = New ServiceModel.ServiceObject(DirectCast(TodoServiceLocator.ModelProvider.Definition, Definition.DefinitionWithItems).GetDefinitionByID(docInfo.CurrentID.DefinitionID), TodoServiceLocator.ModelProvider)
        ret.SetDoc(docInfo)
        Return ret
    End Function

    Public Function GetAllByDefinition(definition As String, Optional useCache As Boolean = True) As ViewServiceObjectCollection
        ' Backslashes are doubled before quotes are escaped, so the added escape characters are
        ' not doubled again: O'Neil becomes O\'Neil. Nothing is treated as an empty string.
        Dim safeDefinition = If(definition, "").Replace("\", "\\").Replace("'", "\'")
        Dim searchCriteria = $"c._INF.DefinitionID = '{safeDefinition}'"
        If useCache Then
            ' The cache key uses the raw definition, not the escaped one.
            Return GetOrCreateViewServiceObjectCollection(Of ServiceModel.ServiceObject, ViewServiceObject)(definition, Function() New ViewServiceObjectCollection(searchCriteria))
        Else
            Return New ViewServiceObjectCollection(searchCriteria)
        End If

    End Function

#Region "Helper"
    Private Function GetOrCreateViewServiceObjectCollection(Of TModel As IUniqueModel, TViewModel As IViewModel(Of TModel))(token As String, factory As Func(Of TodoDocumentObjectViewCollectionBase(Of TModel, TViewModel))) As TodoDocumentObjectViewCollectionBase(Of TModel, TViewModel)
        ' An empty token, including Nothing because VB compares it equal to "", skips the cache
        ' and always builds a new collection.
        If token = "" Then Return factory.Invoke
        If Runtime.Caching.MemoryCache.Default.Contains(token & MCR_COLLECTIONS) Then
            Return CType(Runtime.Caching.MemoryCache.Default.Get(token & MCR_COLLECTIONS), TodoDocumentObjectViewCollectionBase(Of TModel, TViewModel))
        Else
            Dim item = factory.Invoke
            ' The entry expires one hour after creation, after which the next call builds a new
            ' collection.
            Runtime.Caching.MemoryCache.Default.Add(token & MCR_COLLECTIONS, item, DateTime.Now.AddHours(1))
            Return item
        End If
    End Function
#End Region

End Class
