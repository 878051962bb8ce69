Imports pelnevio.todoService.Common
Imports pelnevio.todoService.ViewModel
Imports pelnevio.todoService.Common.ViewModel

Namespace ViewModel
    ''' <summary>
    ''' Adds nothing to ViewModelBase; the descriptor is passed straight to the base constructor.
    ''' </summary>
    Public Class ViewCustomCard
        Inherits ViewModelBase
        Sub New(desc As ViewModelDescriptorBase)
            MyBase.New(desc)
        End Sub
    End Class
End Namespace
