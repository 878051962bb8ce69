Imports pelnevio.todoService.Common
Imports pelnevio.todoService.ViewModel
Imports pelnevio.todoService.Common.ViewModel

Namespace ViewModel
    ''' <summary>
    ''' Adds nothing to ConfirmableViewModelBase; the descriptor is passed straight to the base constructor.
    ''' </summary>
    Public Class ViewCustomCard
        Inherits pelnevio.Common.WPFControls.ConfirmableViewModelBase
        Sub New(desc As ViewModelDescriptorBase)
            MyBase.New(desc)
        End Sub
    End Class
End Namespace
