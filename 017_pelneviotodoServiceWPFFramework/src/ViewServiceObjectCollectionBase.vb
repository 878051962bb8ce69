' Specialises the document view collection for ServiceObject models: each database Document is
' turned into a ServiceObject by ObjectLoadService, and the view type comes from TViewObject.
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.todoService.ServiceModel
Imports Microsoft.Azure.Documents

Public MustInherit Class ViewServiceObjectCollectionBase(Of TViewObject As IViewModel(Of ServiceObject))
    Inherits TodoDocumentObjectViewCollectionBase(Of ServiceObject, TViewObject)

    Public Sub New(where As String)
        MyBase.New(where)
    End Sub

    Protected Overrides Function GetModelFromDatabaseDocument(model As Document) As ServiceObject
        Return ObjectLoadService.CreateServiceObjectFromDocument(model)
    End Function
End Class
