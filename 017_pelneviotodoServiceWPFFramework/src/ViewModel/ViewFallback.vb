Namespace ViewModel

''' <summary>
''' Failsafe view model that only adds constructors; each overload forwards its arguments unchanged
''' to FailsafeViewModelBase, whether it gets a descriptor alone, an IUniqueModel, or any object.
''' </summary>
Public Class ViewFallback
    Inherits pelnevio.todoService.Common.ViewModel.ViewModelFactory.DefaultViewModelRegister.FailsafeViewModelBase

    Public Sub New(desc As pelnevio.todoService.ViewModel.ViewModelDescriptorBase)
        MyBase.New(desc)
    End Sub

    Public Sub New(model As pelnevio.Common.Utilities.Interfaces.IUniqueModel, displayContext As WorkspaceContext, desc As pelnevio.todoService.ViewModel.ViewModelDescriptorBase)
        MyBase.New(model, displayContext, desc)
    End Sub

    Public Sub New(model As Object, displayContext As WorkspaceContext, desc As pelnevio.todoService.ViewModel.ViewModelDescriptorBase)
        MyBase.New(model, displayContext, desc)
    End Sub

End Class

End Namespace
