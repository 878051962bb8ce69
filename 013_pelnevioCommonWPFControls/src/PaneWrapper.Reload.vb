Imports pelnevio.Common.Logging
Imports pelnevio.todoService.Common.ViewModel

''' <summary>
''' The loading part of PaneWrapper: LoadTrigger and Rebase start it.
''' </summary>
Partial Public Class PaneWrapper

    Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger())

    ''' <summary>
    ''' Sets IsBusy, waits RELOAD_DELAY_MS, then builds the view model through the factory and
    ''' sets ViewModel, with this pane as its Container. A failing factory is logged and leaves
    ''' ViewModel as it was.
    ''' </summary>
    Public Async Function ReloadAsync() As Task
        _IsBusy = True
        RaisePropertyChanged(NameOf(IsBusy))
        Try
            Await Task.Delay(RELOAD_DELAY_MS)
            ViewModel = Await Factory()
            ViewModel.Container = Me
        Catch ex As Exception
            log.Error(ex, "Pane view model could not be loaded")
        Finally
            _IsBusy = False
            RaisePropertyChanged(NameOf(IsBusy))
        End Try
    End Function
End Class
