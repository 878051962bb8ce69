' Wraps a view model for display as a pane and builds it from either a synchronous or an
' asynchronous factory, chosen at creation through the Make overloads. The _LoadAsync flag records
' which delegate Factory must call. Rebase swaps in a fixed view model and switches to the
' synchronous path. Loading starts through LoadTrigger or again through Rebase, both by calling
' ReloadAsync. Closing questions go to the view model's CanCloseAsync only when the close is
' interactive.
Imports System.ComponentModel
Imports System.Windows
Imports GalaSoft.MvvmLight.Command
Imports pelnevio.Common.Logging
Imports pelnevio.todoService.Common.ViewModel

Partial Public Class PaneWrapper
    Inherits GalaSoft.MvvmLight.ObservableObject
    Implements IViewModelContainer

    Const RELOAD_DELAY_MS As Integer = 300

    Private _FactoryDelegateAsync As IViewModelContainer.ViewModelFactoryAsyncDelegate
    Private _FactoryDelegate As IViewModelContainer.ViewModelFactoryDelegate
    Private _LoadAsync As Boolean
    ''' <summary>
    ''' Starts empty, and an empty id passed to Make leaves it empty until the first read of ID
    ''' fills it.
    ''' </summary>
    Private _ID As String = ""
    Public ReadOnly Property [ID] As String Implements IViewModelContainer.ID
        Get
            ' Creates a GUID once and keeps it. Make(factory) with the default id therefore yields
            ' a stable random ID, while Make(factory, "a1") returns "a1" on every read.
            If _ID = "" Then
                _ID = System.Guid.NewGuid.ToString
            End If
            Return _ID
        End Get
    End Property

    ''' <summary>
    ''' Both constructors are private. Make's overloads pick one by delegate type, and each
    ''' constructor leaves the other delegate field Nothing.
    ''' </summary>
    Private Sub New(viewModelFactory As IViewModelContainer.ViewModelFactoryAsyncDelegate, id As String)
        Me._ID = id
        _LoadAsync = True
        _FactoryDelegateAsync = viewModelFactory
    End Sub

    Private Sub New(viewModelFactory As IViewModelContainer.ViewModelFactoryDelegate, id As String)
        Me._ID = id
        _LoadAsync = False
        _FactoryDelegate = viewModelFactory
    End Sub


    Private _Triggered As Boolean = False
    Public Property LoadTrigger As Boolean
        Get
            Return _Triggered
        End Get
        Set(value As Boolean)
            ' Acts as a one-shot latch: the first True starts a load, and later writes, including
            ' False, are ignored. No change notification is raised, so a binding cannot retrigger
            ' the load.
            If Not _Triggered Then
                If value Then
                    _Triggered = True
                    ReloadAsync()
                End If
            End If
        End Set
    End Property
    Public ReadOnly Property OpenWidth As Double
        Get
            Return 600
        End Get
    End Property
    Private _IsMinified As Boolean = False
    Public Property IsMinified As Boolean
        Get
            Return _IsMinified
        End Get
        Set(value As Boolean)
            ' Set from ObservableObject raises PropertyChanged only when the value actually
            ' changes.
            [Set](NameOf(IsMinified), _IsMinified, value)
        End Set
    End Property
    Private _IsMaxified As Boolean = False
    Public Property IsMaxified As Boolean
        Get
            Return _IsMaxified
        End Get
        Set(value As Boolean)
            [Set](NameOf(IsMaxified), _IsMaxified, value)
        End Set
    End Property

    Public Shared Function Make(factory As IViewModelContainer.ViewModelFactoryDelegate, Optional [id] As String = "") As PaneWrapper
        Return New PaneWrapper(factory, id)
    End Function

    Public Shared Function Make(factory As IViewModelContainer.ViewModelFactoryAsyncDelegate, Optional [id] As String = "") As PaneWrapper
        Return New PaneWrapper(factory, id)
    End Function

    ''' <summary>
    ''' The id argument is ignored, and the call is forwarded to the current view model, which must
    ''' already be set.
    ''' </summary>
    Public Sub OnClosed(id As String) Implements IViewModelContainer.OnClosed
        ViewModel.OnClosed()
    End Sub

    Public Sub Rebase(newViewModel As ViewModelBase) Implements IViewModelContainer.Rebase
        ' The closure captures newViewModel, so every later reload returns that same instance
        ' instead of building a new one.
        _FactoryDelegate = Function() newViewModel
        ' Forces Factory onto the synchronous branch; the async delegate stays stored but is no
        ' longer called.
        _LoadAsync = False
        ReloadAsync
    End Sub

    Private _IsBusy As Boolean = False
    Public ReadOnly Property IsBusy As Boolean Implements IViewModelContainer.IsBusy
        Get
            Return _IsBusy
        End Get
    End Property

    Private _ViewModel As ViewModelBase
    Public Property ViewModel As ViewModelBase Implements IViewModelContainer.ViewModel
        Get
            Return _ViewModel
        End Get
        Set(value As ViewModelBase)
            [Set](NameOf(ViewModel), _ViewModel, value)
        End Set
    End Property

    ''' <summary>
    ''' This is only supposed to be used, when PaneWrapper is wrapped in some other wrapper
    ''' otherwise the view has its own reference to the PaneWrapper, that will tell if this 
    ''' is visible instead.
    ''' </summary>
    Private _IsOpened As Boolean = False
    Public Property IsOpened As Boolean Implements IViewModelContainer.IsOpened
        Get
            Return _IsOpened
        End Get
        Set(value As Boolean)
            [Set](NameOf(IsOpened), _IsOpened, value)
        End Set
    End Property

    Private Async Function Factory() As Task(Of ViewModelBase)
        ' Picks the delegate matching the constructor used or the last Rebase. In the synchronous
        ' case the Async function wraps the result in a completed task.
        If _LoadAsync Then
            Return Await _FactoryDelegateAsync.Invoke
        Else
            Return _FactoryDelegate.Invoke
        End If
    End Function

    Public Async Function OnClosingAsync(interactive As Boolean) As Task(Of Boolean) Implements IViewModelContainer.OnClosingAsync
        ' A non-interactive close always succeeds without consulting the view model, while an
        ' interactive close lets CanCloseAsync veto it.
        If interactive Then
            Return Await ViewModel.CanCloseAsync()
        Else
            Return True
        End If
    End Function

End Class
