' Declares a view model that only passes its descriptor on to ConfirmableViewModelBase and adds
' nothing of its own.
Imports pelnevio.Common.WPFControls
Imports pelnevio.Common.Utilities

Namespace ViewModel
Public Class ViewMessageCenterBase
  Inherits ConfirmableViewModelBase

  Sub New(desc As pelnevio.todoService.ViewModel.ViewModelDescriptorBase)
    MyBase.New(desc)

  End Sub

End Class
End Namespace
