' Generic base for view models that wrap one model of type TModel. The model is fixed at
' construction and exposed as Target, as the untyped Model and through IViewModel's Model.
Imports pelnevio.todoService.ViewModel

Namespace ViewModel
Public MustInherit Class ViewModelBase(Of TModel As pelnevio.Common.Utilities.Interfaces.IUniqueModel)
    Inherits ViewModelBase
    Implements IModelWrapper
    Implements IViewModel(Of TModel)


    Protected _Target As TModel

    Public ReadOnly Property Target As TModel
        Get
            Return _Target
        End Get
    End Property

    Public ReadOnly Property Model As Object Implements IModelWrapper.Model
        Get
            Return _Target
        End Get
    End Property

    Private ReadOnly Property IViewModel_Model As TModel Implements IViewModel(Of TModel).Model
        Get
            Return Target
        End Get
    End Property

    ''' <summary>
    ''' The base constructor applies the descriptor before the context is assigned; that assignment
    ''' raises Rights. The model is stored last.
    ''' </summary>
    Public Sub New(modelObject As TModel, displayContext As WorkspaceContext, desc As ViewModelDescriptorBase)
        MyBase.New(desc)
        MyBase.WorkspaceContext = displayContext
        _Target = modelObject

    End Sub
End Class
End Namespace
