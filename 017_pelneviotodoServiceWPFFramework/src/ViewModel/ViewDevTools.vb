Imports pelnevio.Common.DBAccess
Imports pelnevio.Common.WPFControls
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.ViewModel
Imports pelnevio.todoService.WPFFramework.ViewModel
Imports System.Windows.Input
Imports GalaSoft.MvvmLight.CommandWpf

Namespace ViewModel

''' <summary>
''' Developer tools view model; the constructor throws unless the service locator reports developer
''' mode, so instances exist only in that mode.
''' </summary>
Public Class ViewDevTools
    Inherits ConfirmableViewModelBase

    Public ReadOnly Property DefaultBalancerSettings As BalancerSettings
        Get
            Return BalancerSettings.DefaultSettings
        End Get
    End Property

    ''' <summary>
    ''' Starts clearing the local cache without blocking and shows a toast from the continuation
    ''' once the returned task completes.
    ''' </summary>
    Private _ClearCacheCommand As ICommand = New RelayCommand(Sub()
                                                                  WPFServiceLocator.LocalCache.ClearCache().ContinueWith(Sub() WPFServiceLocator.NotifyUser("Lokaler Cache bereinigt", "_ToastNotification"))
                                                              End Sub)
    Public ReadOnly Property ClearCacheCommand As ICommand
        Get
            Return _ClearCacheCommand
        End Get
    End Property

    ''' <summary>
    ''' Inverted view of the shared NoCollectionCaching flag, so True means caching is on; the
    ''' setter writes Not value through Set, so unchecking sets NoCollectionCaching to True.
    ''' </summary>
    Public Property CollectionCaching As Boolean
        Get
            Return Not TodoServiceLocator.NoCollectionCaching
        End Get
        Set(value As Boolean)
            [Set](Of Boolean)(NameOf(CollectionCaching), TodoServiceLocator.NoCollectionCaching, Not value)
        End Set
    End Property

    ''' <summary>
    ''' Forces a full garbage collection on demand.
    ''' </summary>
    Private _CollectGarbageCommand As ICommand = New RelayCommand(Sub()
                                                                      GC.Collect()
                                                                  End Sub)
    Public ReadOnly Property CollectGarbageCommand As ICommand
        Get
            Return _CollectGarbageCommand
        End Get
    End Property

    Public Sub New()
        MyBase.New(Nothing)

        If Not WPFServiceLocator.IsInDeveloperMode Then
            Throw New Exception("Not in Developer Mode")
        End If
    End Sub

End Class

End Namespace
