Imports System.Runtime.CompilerServices
Imports pelnevio.todoService.Common
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.Utilities.Json
Imports pelnevio.Common.Utilities.Interfaces
Imports pelnevio.todoService.ServiceModel
Imports pelnevio.todoService.Common.ViewModel
Imports Microsoft.Azure.Documents

''' <summary>
''' Base for view collections whose items load as Azure Cosmos DB documents; the constructor passes
''' the caller's filter to the base loader, and each loaded document is keyed by its own Id and by
''' the DocumentID from its "_INF" metadata.
''' </summary>
Public MustInherit Class TodoDocumentObjectViewCollectionBase(Of TModel As IUniqueModel, TViewObject As IViewModel(Of TModel))
    Inherits ViewObjectCollectionBase(Of Document, TModel, TViewObject)

    ''' <summary>
    ''' The "*" selector makes the loader select whole documents, which GetKeyFromDatabaseDocument
    ''' and the model conversion then read.
    ''' </summary>
    Public Sub New(where As String)
        ' The caller's where text is passed through unchanged as the load filter.
        MyBase.New("*", where)
    End Sub


    ''' <summary>
    ''' The key pairs the document's Id (I) with the DocumentID read from its "_INF" property as
    ''' MetaInformation (O).
    ''' </summary>
    Protected Overrides Function GetKeyFromDatabaseDocument(model As Document) As ReactiveItemLoader(Of Document, TModel).IDWrapper
        Return New ReactiveItemLoader(Of Document, TModel).IDWrapper() With {
            .I = model.Id,
            .O = model.GetPropertyValue(Of MetaInformation)("_INF").DocumentID
        }
    End Function
End Class
