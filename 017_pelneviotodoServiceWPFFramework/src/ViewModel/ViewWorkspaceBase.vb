' Base view model for a workspace shell that holds the main menu commands, the open panes, the
' selected pane and the menu open flags. The constructor starts the subclass's asynchronous
' initialization, registers for client updates and listens for ViewModelClosed messages, which
' dispose and remove the matching pane on the UI thread. Menu commands are built lazily from the
' subclass's LoadCommands, extended with developer commands when a developer is logged in, and
' filtered by accessibility. They are rebuilt in place when a workspace change arrives. Selecting
' a pane through SelectedView or SetView adds it to OpenedViews first if it is not already open.
Imports System.Collections.ObjectModel
Imports GalaSoft.MvvmLight
Imports GalaSoft.MvvmLight.Threading
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.WPFControls
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.todoService.DBAccess
Imports pelnevio.todoService.ViewModel
Imports Akavache
Imports pelnevio.Common

Namespace ViewModel

Public MustInherit Class ViewWorkspaceBase
    Inherits ConfirmableObservableViewModelBase(Of WorkspaceBase)
    Implements IClientUpdateListener

    Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger)

    Public MustOverride ReadOnly Property WorkingDB As CosmosDBBase

    Protected MustOverride Function _InitWorkSpace() As Task(Of Boolean)

    ''' <summary>
    ''' Workspace changes clear and refill the same collection rather than replacing it, so bindings
    ''' to MainMenuCommands see the new items. Behavior and script changes only reload dictionaries.
    ''' </summary>
    Public Sub OnClientUpdates(updatemessage As ClientUpdateMessage) Implements IClientUpdateListener.OnClientUpdates
        If updatemessage.ChangeSource = ClientUpdateMessage.ChangeSources.Workspace Then
            MainMenuCommands.Clear()
            For Each menuCommand In _LoadCommands()
                MainMenuCommands.Add(menuCommand)
            Next
        End If
        If updatemessage.ChangeSource = ClientUpdateMessage.ChangeSources.Behavior OrElse updatemessage.ChangeSource = ClientUpdateMessage.ChangeSources.Script Then
            WPFServiceLocator.LoadDictionaries()
        End If
    End Sub

    Public Sub New(modelObject As WorkspaceBase, displayContext As WorkspaceContext, desc As ViewModelDescriptorBase)
        MyBase.New(modelObject, displayContext, desc)
        ' InitWorkSpace is an Async Sub, so it returns at its first await and the registrations
        ' below can run while _InitWorkSpace is still pending.
        InitWorkSpace()

        WPFServiceLocator.RegisterForClientUpdates(Me)
        ' Each ViewModelClosed message passes its ContainerID to CloseView.
        WPFServiceLocator.Messenger.Register(Of ViewModelClosed)(Me,
                                                                 Sub(msg)
                                                                     CloseView(msg.ContainerID)
                                                                 End Sub,
                                                                 False)
    End Sub

    Private Sub CloseView(id As String)
        Try
            ' The removal runs at once when already on the UI thread and is queued otherwise. The
            ' Try only covers that dispatch, not a removal that runs later from the queue.
            DispatcherHelper.CheckBeginInvokeOnUI(
                    Sub()
                        RemoveAndDispose(id)
                    End Sub)
        Catch ex As Exception
            log.Warn(ex, "Could not close ViewModel")
        End Try

    End Sub

    Public Sub RemoveAndDispose(id As String)
        ' Iterating over a ToArray snapshot lets panes be removed from OpenedViews during the
        ' loop. Every pane with the ID is disposed and removed, and an unknown ID does nothing.
        For Each pane In OpenedViews.ToArray
            If pane.ID = id Then
                pane.ViewModel.Dispose()
                OpenedViews.Remove(pane)
            End If
        Next
    End Sub

    Private _HamburgerMainMenu As Boolean = False
    Public Property IsHamburgerMainMenu As Boolean
        Get
            Return _HamburgerMainMenu
        End Get
        Set(value As Boolean)
            If _HamburgerMainMenu <> value Then
                _HamburgerMainMenu = value
                RaisePropertyChanged("IsHamburgerMainMenu")
            End If
        End Set
    End Property

    Private _MainMenuCommands As ObservableCollection(Of WPFCommandBase)
    Public ReadOnly Property MainMenuCommands As ObservableCollection(Of WPFCommandBase)
        Get
            If _MainMenuCommands Is Nothing Then
                _MainMenuCommands = New ObservableCollection(Of WPFCommandBase)(_LoadCommands())
            End If
            Return _MainMenuCommands
        End Get
    End Property

    Protected MustOverride Function LoadCommands() As IEnumerable(Of WPFCommandBase)

    ''' <summary>
    ''' LoadCommands is called immediately, but the Concat and Where below are deferred and are
    ''' evaluated when the caller enumerates the result.
    ''' </summary>
    Private Function _LoadCommands() As IEnumerable(Of WPFCommandBase)
        Dim l = LoadCommands()

        Dim c As WPFCommandCollection = Nothing
        If (WPFServiceLocator.DevUserLoggedIn) Then
            Try
                ' Any failure is swallowed and leaves c as Nothing, so the menu falls back to the
                ' subclass commands alone. Failures include First finding no "dev_local_commands"
                ' definition and XML that does not deserialize.
                c = XMLHelper.DeserializeFromString(Of WPFCommandCollection)(
                        CosmosDBResources.Resources.GetDefinitions.First(Function(x) x.Name = "dev_local_commands").Body)
            Catch ex As Exception
            End Try
        End If

        If c IsNot Nothing Then
            l = l.Concat(c.Items)
        End If

        Return l.Where(Function(cmd) TodoServiceLocator.Accessible(cmd))
    End Function

    ''' <summary>
    ''' With the default True, newly opened panes are inserted at the front of OpenedViews. Changing
    ''' this raises no notification.
    ''' </summary>
    Private _ReverseInsert As Boolean = True
    Public Property ReverseInsert As Boolean
        Get
            Return _ReverseInsert
        End Get
        Set(value As Boolean)
            _ReverseInsert = value
        End Set
    End Property

    Private _OpenedViews As ObservableCollection(Of PaneWrapper)
    Public ReadOnly Property OpenedViews As ObservableCollection(Of PaneWrapper)
        Get
            If _OpenedViews Is Nothing Then
                _OpenedViews = New ObservableCollection(Of PaneWrapper)(_LoadInitialViews())
            End If
            Return _OpenedViews
        End Get
    End Property

    ''' <summary>
    ''' Returns no panes unless a subclass overrides it. It runs once, on the first read of
    ''' OpenedViews.
    ''' </summary>
    Protected Overridable Function _LoadInitialViews() As List(Of PaneWrapper)
        Return New List(Of PaneWrapper)
    End Function

    Public Sub SetViewBG(value As PaneWrapper)
        ' The Task from SetView is not awaited, so the caller returns before the 400 ms delay and
        ' the notification that follows it.
        SetView(value)
    End Sub

    Private _SelectedPane As PaneWrapper
    Public Property SelectedView As PaneWrapper
        Get
            Return _SelectedPane
        End Get
        Set(value As PaneWrapper)
            SetView(value)
        End Set
    End Property

    Private _ListeningForMenuCloseEvents As Boolean = False
    Private _MainMenuOpen As Boolean = False
    Public Property MainMenuOpen As Boolean
        Get
            ' On the first read only, a weak handler is attached to the pinned setting for all of
            ' its property changes, and OnMainMenuPinnedChanged then filters for "Value". Pinning
            ' or unpinning the menu closes it.
            If Not _ListeningForMenuCloseEvents Then
                ComponentModel.PropertyChangedEventManager.AddHandler(WPFServiceLocator.ClientSettings.IsMainMenuPinned, AddressOf OnMainMenuPinnedChanged, String.Empty)
                _ListeningForMenuCloseEvents = True
            End If
            Return _MainMenuOpen
        End Get
        Set(value As Boolean)
            ' The base Set call stores the value, and its True result gates the explicit
            ' notification.
            If MyBase.[Set]("MainMenuOpen", _MainMenuOpen, value, False) Then
                RaisePropertyChanged("MainMenuOpen")
            End If
        End Set
    End Property

    Private Sub OnMainMenuPinnedChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "Value" Then
            MainMenuOpen = False
        End If
    End Sub

    Private _ToolMenuOpen As Boolean = False
    Public Property ToolMenuOpen As Boolean
        Get
            Return _ToolMenuOpen
        End Get
        Set(value As Boolean)
            If MyBase.[Set]("ToolMenuOpen", _ToolMenuOpen, value, False) Then
                RaisePropertyChanged("ToolMenuOpen")
            End If
        End Set
    End Property


    Public ReadOnly Property IsMainMenuSearchable As Boolean
        Get
            ' Re-evaluated on every read against the current workspace's options. No change
            ' notification is raised when those options change.
            Return Not WPFServiceLocator.ClientEnvironment.Workspace.Resource.WorkspaceOptions.HasFlag(
                WPFCommandCollection.WorkspaceFlags.DisableMenuSearch)
        End Get
    End Property

    Private _QuickSearchResult As QuickSearch
    Public ReadOnly Property QuickSearch As QuickSearch
        Get
            If _QuickSearchResult Is Nothing Then
                _QuickSearchResult = New QuickSearch
            End If
            Return _QuickSearchResult
        End Get
    End Property

    Private Async Sub InitWorkSpace()
        Await _InitWorkSpace()
    End Sub


    Public Async Function SetView(value As PaneWrapper) As Task
        ' Passing Nothing selects the last pane in OpenedViews, so with three panes it picks index
        ' 2. With ReverseInsert on, that is the earliest inserted pane. If no panes are open, the
        ' previous selection is kept.
        If value Is Nothing Then
            If OpenedViews.Count > 0 Then
                _SelectedPane = OpenedViews(OpenedViews.Count - 1)
            End If
        Else
            _SelectedPane = value
        End If

        ' A pane counts as open when its ID matches, not when it is the same object. A Nothing
        ' selection skips insertion.
        If Not (_SelectedPane Is Nothing OrElse OpenedViews.Any(Function(pane) pane.ID = _SelectedPane.ID)) Then
            log.Trace("Pane is not Opened yet - adding")
            If ReverseInsert Then
                OpenedViews.Insert(0, _SelectedPane)
            Else
                OpenedViews.Add(_SelectedPane)
            End If
            'give it <delay> ms to show before adding the document
            Await Task.Delay(400)
        End If
        ' SelectedView is notified even when the selection did not change. For a newly inserted
        ' pane, this happens only after the delay.
        RaisePropertyChanged(Function() SelectedView)
    End Function


End Class


End Namespace
