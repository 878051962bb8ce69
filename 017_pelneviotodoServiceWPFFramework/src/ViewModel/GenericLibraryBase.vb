Imports pelnevio.todoService.Syrenia.Expressions

Namespace ViewModel
Public MustInherit Class GenericLibraryBase(Of TData As GenericCustomerObjectBase, TModel As GenericDBDocumentBase(Of TData), TViewModel As ViewGenericObjectBase(Of TData, TModel))
    Inherits LibraryBase(Of TModel, TViewModel)

    Protected MustOverride Function _DefinitionID() As String

    Public Sub New(desc As pelnevio.todoService.ViewModel.ViewModelDescriptorBase)
        MyBase.New(desc)

    End Sub


    ''' <summary>
    ''' Restricts the query to documents of the subclass's definition, as returned by _DefinitionID.
    ''' </summary>
    Protected Overrides Function _GetExpression() As RootExpression
        Return RootExpression.FromDefinitions(GenericCustomerObjectBase.DefinitionID(_DefinitionID))
    End Function

End Class
End Namespace
