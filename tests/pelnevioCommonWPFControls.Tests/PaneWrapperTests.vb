Imports pelnevio.Common.WPFControls
Imports pelnevio.todoService.Common.ViewModel

Public Class PaneWrapperTests

    ''' <summary>
    ''' Polls every 20 ms for up to 10 seconds and returns quietly on timeout, leaving the following
    ''' Assert.Same to report a failure.
    ''' </summary>
    Private Shared Async Function WaitForViewModel(pane As PaneWrapper, expected As ViewModelBase) As Task
        Dim until = Date.Now.AddSeconds(10)
        While pane.ViewModel IsNot expected AndAlso Date.Now < until
            Await Task.Delay(20)
        End While
    End Function

    <Fact>
    Public Async Function LoadTrigger_BuildsTheViewModelOnce_AndRebaseSwapsIt() As Task
        Dim built = 0
        Dim first As New EmptyViewModel()
        ' The factory counts its calls, so the test can check that loading ran only once.
        Dim pane = PaneWrapper.Make(Function()
                                        built += 1
                                        Return first
                                    End Function)
        Assert.Null(pane.ViewModel)

        pane.LoadTrigger = True
        ' IsBusy is already set right after the trigger, before the view model arrives, because
        ' loading runs asynchronously.
        Assert.True(pane.IsBusy)
        Await WaitForViewModel(pane, first)
        ' A second trigger after loading must not rebuild: built stays 1.
        pane.LoadTrigger = True

        Assert.Same(first, pane.ViewModel)
        Assert.False(pane.IsBusy)
        Assert.Equal(1, built)

        Dim second As New EmptyViewModel()
        ' Rebase swaps the view model asynchronously too, so the test waits again.
        pane.Rebase(second)
        Await WaitForViewModel(pane, second)
        Assert.Same(second, pane.ViewModel)
    End Function

    <Fact>
    Public Async Function AsyncFactory_IsAwaited() As Task
        Dim vm As New EmptyViewModel()
        ' The cast gives the async lambda a Task(Of ViewModelBase) result, the type the factory
        ' parameter takes.
        Dim pane = PaneWrapper.Make(Async Function()
                                        Await Task.Delay(10)
                                        Return CType(vm, ViewModelBase)
                                    End Function)

        pane.LoadTrigger = True
        Await WaitForViewModel(pane, vm)

        Assert.Same(vm, pane.ViewModel)
        ' A loaded pane asked by OnClosingAsync(False) answers True.
        Assert.True(Await pane.OnClosingAsync(False))
    End Function

    <Fact>
    Public Async Function CloseCommand_TellsTheWorkspaceToClosePane() As Task
        Dim vm As New EmptyViewModel()
        Dim pane = PaneWrapper.Make(Function() vm)
        ' ReloadAsync loads the view model directly, without setting LoadTrigger.
        Await pane.ReloadAsync()
        Dim closed As New List(Of String)
        Dim recipient As New Object()
        ' The True argument also delivers messages of types derived from ViewModelClosed to this
        ' recipient.
        GalaSoft.MvvmLight.Messaging.Messenger.Default.Register(Of ViewModelClosed)(recipient, Sub(m) closed.Add(m.ContainerID), True)

        vm.CloseCommand.Execute(Nothing)

        ' Exactly one message arrives, and its ContainerID is the pane's ID.
        Assert.Equal({pane.ID}, closed)
    End Function
End Class
