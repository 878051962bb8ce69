' View model presenting a ProjectAccessPoint in a workspace context; all behaviour comes from
' ViewInternalObjectBase.
Imports pelnevio.Common.ViewModel
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.Common.ObjectModel

Namespace ViewModel
Public Class ViewAccessPoint
    Inherits ViewInternalObjectBase

    Public Sub New(modelObject As ProjectAccessPoint, displayContext As WorkspaceContext, Optional desc As pelnevio.todoService.ViewModel.ViewModelDescriptorBase = Nothing)
        MyBase.New(modelObject, displayContext, desc)
    End Sub

End Class
End Namespace
