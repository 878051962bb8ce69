' Base view model for developer tools that passes its own Descriptor to the confirmable base.
' CanHide stays false because nothing in the class assigns _CanHide.
Imports GalaSoft.MvvmLight.CommandWpf
Imports pelnevio.Common.WPFControls
Imports pelnevio.todoService.Common

Namespace ViewModel

Public Class DeveloperToolBase
    Inherits ConfirmableViewModelBase

    Public Sub New()
        MyBase.New(New Descriptor)
    End Sub

    Private _CanHide As Boolean = False
    Public ReadOnly Property CanHide As Boolean
        Get
            Return _CanHide
        End Get
    End Property

    Public Class Descriptor
        Inherits pelnevio.todoService.ViewModel.ViewModelDescriptorBase(Of DeveloperToolBase)

    End Class
End Class

End Namespace
