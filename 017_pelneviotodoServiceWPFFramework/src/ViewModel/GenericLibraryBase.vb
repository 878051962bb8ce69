Imports pelnevio.todoService.Syrenia.Expressions

Namespace ViewModel
Public MustInherit Class GenericLibraryBase(Of TData As GenericCustomerObjectBase, TModel As GenericDBDocumentBase(Of TData), TViewModel As ViewGenericObjectBase(Of TData, TModel))
    Inherits LibraryBase(Of TModel, TViewModel)

    Protected MustOverride Function _DefinitionID() As String

    Public Sub New(desc As pelnevio.todoService.ViewModel.ViewModelDescriptorBase)
        MyBase.New(desc)

    End Sub

    ''' <summary>
    ''' The stored document as its model: built with its definition ID, as the generic document
    ''' factory builds it, then filled from the document.
    ''' </summary>
    Protected Overrides Function _ModelFactory(document As Microsoft.Azure.Documents.Document) As TModel
        Dim info = pelnevio.Common.DBAccess.CosmosDBAccessProvider.DocInfoFromDocument(document)
        Dim model = DirectCast(Activator.CreateInstance(GetType(TModel), info.CurrentID.DefinitionID), TModel)
        model.SetDoc(info)
        Return model
    End Function


    ''' <summary>
    ''' Restricts the query to documents of the subclass's definition, as returned by _DefinitionID.
    ''' </summary>
    Protected Overrides Function _GetExpression() As RootExpression
        Return RootExpression.FromDefinitions(GenericCustomerObjectBase.DefinitionID(_DefinitionID))
    End Function

End Class
End Namespace
