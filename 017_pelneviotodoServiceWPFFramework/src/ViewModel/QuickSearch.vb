' Runs a quick customer search as a WPF view model: it reports progress and outcome through
' bindable text and flags, and fills a collection of result wrappers. TriggerSearch takes the
' search service from the options, clears earlier state and queries the customer database. Text
' that is too short, too many hits or no hits ends with a message only. One hit hands its view
' object straight to WPFServiceLocator.CallIntoView. Several hits are loaded one at a time with
' short delays. A wrapper's action command hides the results, resets the stored search service and
' runs the item's view command.
Imports System.Collections.ObjectModel
Imports System.Runtime.Caching
Imports System.Windows.Input
Imports GalaSoft.MvvmLight
Imports GalaSoft.MvvmLight.CommandWpf
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Common.Enumerations
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.todoService.DBAccess
Imports pelnevio.todoService.ServiceModel

Namespace ViewModel
    Public Class QuickSearch
        Inherits ObservableObject
        Implements ISearchable

        Private Shared ReadOnly log As LogService = New LogService(NLog.LogManager.GetCurrentClassLogger())

        Private _HasResult As Boolean
        Public Property HasResult As Boolean
            Get
                Return _HasResult
            End Get
            Set(value As Boolean)
                ' ObservableObject.Set raises PropertyChanged only when the new value differs from
                ' the field, so setting HasResult to False twice notifies once.
                MyBase.Set(Of Boolean)(Function() HasResult, _HasResult, value)
            End Set
        End Property

        Private _ResultInfo As String
        Public Property ResultInfo As String
            Get
                Return _ResultInfo
            End Get
            Set(value As String)
                MyBase.Set(Of String)(Function() ResultInfo, _ResultInfo, value)
            End Set
        End Property

        Private _SearchInProgress As Boolean = False
        Public Property SearchInProgress As Boolean
            Get
                Return _SearchInProgress
            End Get
            Set(value As Boolean)
                MyBase.Set(Of Boolean)(Function() SearchInProgress, _SearchInProgress, value)
                ' Available is computed from SearchInProgress and has no setter, so its change
                ' must be announced here or bindings to Available would keep the old value.
                RaisePropertyChanged(Of Boolean)(Function() Available)
            End Set
        End Property

        Private _CurrentResult As QuickSearchResponse
        Public Property CurrentResult As QuickSearchResponse
            Get
                Return _CurrentResult
            End Get
            Set(value As QuickSearchResponse)
                MyBase.Set(Of QuickSearchResponse)(Function() CurrentResult, _CurrentResult, value)
            End Set
        End Property

        Public ReadOnly Property IsAllowed As Boolean
            Get
                ' True unless the workspace option bits include DisableOnlineSearch; HasFlag tests
                ' that bit while ignoring the other flags.
                Return Not WPFServiceLocator.ClientEnvironment.Workspace.Resource.WorkspaceOptions.HasFlag(WPFCommandCollection.WorkspaceFlags.DisableOnlineSearch)
            End Get
        End Property

        Public ReadOnly Property Available As Boolean
            Get
                Return Not SearchInProgress
            End Get
        End Property

        ''' <summary>
        ''' Pairs a result view object with the command that opens it and the owning QuickSearch, so
        ''' a list item can close the result panel on its owner before opening.
        ''' </summary>
        Public Class SearchResultWrapper(Of T)

            Private _WrappedObject As T
            Public Property WrappedObject As T
                Get
                    Return _WrappedObject
                End Get
                Set(value As T)
                    _WrappedObject = value
                End Set
            End Property

            Private _DoubleClickCommand As ICommand
            Public Property DoubleClickCommand As ICommand
                Get
                    Return _DoubleClickCommand
                End Get
                Set(value As ICommand)
                    _DoubleClickCommand = value
                End Set
            End Property

            Private _Source As QuickSearch
            Public Property Source As QuickSearch
                Get
                    Return _Source
                End Get
                Set(value As QuickSearch)
                    _Source = value
                End Set
            End Property

            Public Sub New(wrappedObject As T, doubleClickCommand As ICommand, source As QuickSearch)
                Me.WrappedObject = wrappedObject
                Me.DoubleClickCommand = doubleClickCommand
                Me.Source = source
            End Sub

            ''' <summary>
            ''' The relay command is built in the field initializer so every wrapper gets its own
            ''' command bound to its own ActionExecute.
            ''' </summary>
            Private _ActionCommand As ICommand = New RelayCommand(Of Object)(AddressOf ActionExecute)
            Public ReadOnly Property ActionCommand As ICommand
                Get
                    Return _ActionCommand
                End Get
            End Property

            ''' <summary>
            ''' Order matters: the panel is hidden and the search service reset before the item
            ''' opens. This needs Source to be set and the owner's _MySearchService to be assigned
            ''' by OnRegister or TriggerSearch, or it throws NullReferenceException.
            ''' </summary>
            Private Sub ActionExecute(arg As Object)
                Source.HasResult = False
                Source._MySearchService.Reset()
                DoubleClickCommand.Execute(arg)
            End Sub

        End Class

        Private _Results As ObservableCollection(Of SearchResultWrapper(Of ViewServiceObject))
        Public ReadOnly Property Results As ObservableCollection(Of SearchResultWrapper(Of ViewServiceObject))
            Get
                ' Created lazily on first read, so Results never returns Nothing and TriggerSearch
                ' can Clear it at once.
                If _Results Is Nothing Then
                    _Results = New ObservableCollection(Of SearchResultWrapper(Of ViewServiceObject))()
                End If
                Return _Results
            End Get
        End Property

        ''' <summary>
        ''' Both values are milliseconds passed to Task.Delay: a pause before the first result
        ''' loads, then a pause before each result.
        ''' </summary>
        Private Const QuickSearchStartupDelay As Integer = 500
        Private Const QuickSearchResultDelay As Integer = 100

        ''' <summary>
        ''' The token is ignored; this overload only forwards to the one-argument TriggerSearch.
        ''' </summary>
        Public Sub TriggerSearch(SearchOptions As SearchPattern, token As String) Implements ISearchable.TriggerSearch
            Me.TriggerSearch(SearchOptions)
        End Sub

        Public Event SearchCompleted As ISearchable.SearchCompletedEventHandler Implements ISearchable.SearchCompleted

        Private Sub ViewWorkspaceBase_SearchCompleted(sender As Object, e As SearchCompletedEventArgs) Handles Me.SearchCompleted
        End Sub

        ''' <summary>
        ''' As an Async Sub, callers cannot await it; SearchInProgress and HasResult are the only
        ''' signals that it has finished. Every early Return still runs the Finally block, which
        ''' clears SearchInProgress.
        ''' </summary>
        Public Async Sub TriggerSearch(SearchOptions As SearchPattern) Implements ISearchable.TriggerSearch
            ' Overwrites any service given to OnRegister, so a wrapper's action resets the service
            ' of the latest search.
            _MySearchService = SearchOptions.Source
            HasResult = False
            Results.Clear()
            SearchInProgress = True
            Try
                ' VB Trim turns Nothing into an empty string, so null text also gets this message.
                ' For example, " a " trims to "a", whose length 1 is below 2.
                If Len(Trim(SearchOptions.UserProvidedSearchText)) < 2 Then
                    ResultInfo = "Geben Sie mindestens 2 Buchstaben ein!"
                    HasResult = True
                    Return
                End If

                CurrentResult = Await TodoServiceLocator.CustomerDB.QuickSearch(SearchOptions.UserProvidedSearchText)

                If CurrentResult.TooManyResults Then
                    ' The limit shown comes from DBAccess.SearchOptions.DefaultSearch.max.
                    ResultInfo = $"Mehr als {DBAccess.SearchOptions.DefaultSearch.max} Suchergebnisse.{vbLf}Bitte verfeinern Sie Ihre Suchanfrage."
                    HasResult = True
                    Return
                End If

                Select Case CurrentResult.ResultCount
                    Case 0
                        ResultInfo = "Keine Suchergebnisse"
                        HasResult = True
                        Return
                    ' HasResult is never set on this path, so the result panel stays hidden while
                    ' the single item opens. If Results is Nothing the method returns with the
                    ' message set but the panel still hidden.
                    Case 1
                        ResultInfo = "Ein Suchergebnis"

                        If CurrentResult.Results Is Nothing Then Return
                        Dim item As Common.ViewModel.ViewModelBase = Await TodoServiceLocator.ViewModelFactory.CreateNewAsync(Await WPFServiceLocator.CustomerObjects.GetItemAsync(CurrentResult.Results.First().DocumentID))
                        Dim viewObject As ViewServiceObject = TryCast(item, ViewServiceObject)
                        If viewObject Is Nothing Then Return
                        viewObject.DisplayMode = DisplayModes.Auto
                        WPFServiceLocator.CallIntoView(viewObject)
                        Return
                    Case Else
                        ' count starts at the total and falls by one per item processed. With 3
                        ' results the text goes "Lade 3/3", "Lade 2/3", "Lade 1/3", "Lade 0/3".
                        Dim count As Long = CurrentResult.ResultCount
                        ResultInfo = $"Lade {count}/{CurrentResult.ResultCount} Suchergebnisse"
                        HasResult = True
                        ' With 3 results these waits add up to at least 500 + 3 × 100 = 800 ms
                        ' before loading ends.
                        Await Task.Delay(QuickSearchStartupDelay)

                        If CurrentResult.Results IsNot Nothing Then
                            For Each resNEW In CurrentResult.Results
                                Await Task.Delay(QuickSearchResultDelay)
                                Dim item As Common.ViewModel.ViewModelBase = Await TodoServiceLocator.ViewModelFactory.CreateNewAsync(Await WPFServiceLocator.CustomerObjects.GetItemAsync(resNEW.DocumentID))
                                Dim viewObject As ViewServiceObject = TryCast(item, ViewServiceObject)
                                If viewObject IsNot Nothing Then
                                    Results.Add(New SearchResultWrapper(Of ViewServiceObject)(viewObject, viewObject.ViewCommand, Me))
                                End If
                                ' Counts down even when TryCast fails, so skipped items still
                                ' advance the progress text.
                                count -= 1
                                ResultInfo = $"Lade {count}/{CurrentResult.ResultCount} Suchergebnisse"
                            Next
                        End If
                End Select

                ' Reached only after the multi-result loop, because each other case returns
                ' earlier.
                ResultInfo = $"{CurrentResult.ResultCount} Suchergebnisse"
                HasResult = True
            Catch ex As Exception
                ' The error is logged and rethrown. Finally still clears SearchInProgress, so
                ' Available becomes true again.
                log.Error(ex, "Error in QuickSearch", Nothing)
                Throw ex
            Finally
                SearchInProgress = False
            End Try
        End Sub

        ''' <summary>
        ''' Closing only hides the panel. Results and ResultInfo keep their contents until the next
        ''' search clears them.
        ''' </summary>
        Dim _CloseCommand As RelayCommand = New RelayCommand(Sub() HasResult = False)
        Dim _MySearchService As ISearchService

        ''' <summary>
        ''' Keeps the service that wrappers reset when an item is chosen.
        ''' </summary>
        Public Sub OnRegister(service As ISearchService) Implements ISearchable.OnRegister
            _MySearchService = service
        End Sub

        Public ReadOnly Property CloseCommand As RelayCommand
            Get
                Return _CloseCommand
            End Get
        End Property


    End Class
End Namespace
