Imports pelnevio.Common.DBAccess
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.Logging
Imports pelnevio.todoService.Syrenia
Imports pelnevio.todoService.Syrenia.DBAccess

''' <summary>
''' This Loaderclass queries the backend and tries to access all items as stored on the disk defined by the caches storage provider
''' if successfull, the delegated Callback function is called with the item as Paramater
''' </summary>
''' <typeparam name="TDocument"></typeparam>
Public Class DocumentLoader(Of TDocument)
    Inherits DocumentLoaderBase

    Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger())

    ''' <summary>
    ''' the Method called if a Item was successfully loaded and is accessable
    ''' </summary>
    ''' <param name="item"></param>
    Public Delegate Function OnItemLoadedAsyncDelegate(ByVal item As TDocument) As Task

    ''' <summary>
    ''' The Method invoked if an item is loaded successfully
    ''' </summary>
    Dim _Callback As OnItemLoadedAsyncDelegate
    ''' <summary>
    ''' determines whether or not to use ConfigureAwait(False) over all async and awaits
    ''' </summary>
    Dim _ConfigureAwait As Boolean = False
    ''' <summary>
    ''' the Cache the data is loaded into
    ''' </summary>
    Dim _Cache As ObservableDocumentCache(Of TDocument)

    ''' <summary>
    ''' the query that is being used by the loader to search the backend
    ''' </summary>
    Dim _WhereClause As IQueryGenerator

    Public Sub New(ap As CosmosDBAccessProvider, whereClause As IQueryGenerator, collection As String, callback As OnItemLoadedAsyncDelegate, cache As ObservableDocumentCache(Of TDocument))
        MyBase.New(ap, collection)
        _Callback = callback
        _Cache = cache
        ' The caller's generator is changed in place. An empty prefix falls back to the
        ' resource query, and any existing postfix is replaced, so only documents with
        ' DocumentStatus 1 are selected.
        If whereClause.Prefix = "" Then whereClause.Prefix = My.Resources.IDResponseQuery
        whereClause.Postfix = " AND (c._INF.DocumentStatus=1)"
        _WhereClause = whereClause
    End Sub

    ''' <summary>
    ''' Gets the Balanced Idquerymechanism for this Loader
    ''' </summary>
    ''' <returns></returns>
    Private Function GetBalancer() As SqlQueryBalancer(Of IDResponse)
        Dim Ret = _Provider.GetBalancer(Of IDResponse)(_WhereClause, _Collection, New Action(Of BalancerMessage)(AddressOf OnBalancerUpdateRecieved), Nothing)
        Ret.Tracer = AddressOf log.Debug
        Return Ret
    End Function

    Private Sub OnBalancerUpdateRecieved(obj As BalancerMessage)
        ' Only Count reports move progress forward. Other balancer message types are ignored.
        If obj.Type = BalancerMessage.ReportTypes.Count Then Count(obj.Count)
    End Sub

    ''' <summary>
    ''' causes a Percentage of cache reads fail by chance to test fault tolerance for the cache timestamp
    ''' </summary>
    Private Sub DoSimulatedCacheMisses()
        ' A setting of 0 or less disables this. Otherwise KeyNotFoundException is thrown
        ' whenever the random number is at most the setting, so 10 means roughly one read in
        ' ten.
        If SimulatedCacheMisses > 0 AndAlso Helpers.RandomNumber(0, 100) <= SimulatedCacheMisses Then
            Throw New KeyNotFoundException
        End If
    End Sub

    ''' <summary>
    ''' Load Items
    ''' </summary>
    ''' <returns></returns>
    Public Async Function Execute(Optional ByVal forceRefresh As Boolean = False, Optional ByVal awaitCallback As Boolean = True) As Task
        ' A forced refresh resets the counters to -1/0/0 before any query starts.
        If forceRefresh Then
            SetLoadState(ContentLoadingStates.Refreshing)
            Reset()
        End If

        ' Only Refreshing or Faulty starts a query. In Ready or Loading a call does
        ' nothing. Faulty keeps its state while it retries.
        If LoadState = ContentLoadingStates.Refreshing OrElse LoadState = ContentLoadingStates.Faulty Then
            _ConfigureAwait = awaitCallback
            If LoadState = ContentLoadingStates.Refreshing Then SetLoadState(ContentLoadingStates.Loading)

            ' The awaited total is set only after the balancer finishes. If the counted items
            ' already match it, the state switches to Ready at that point.
            SetAwaitedItems(Await GetBalancer.Execute(AddressOf OnIDRecieved, awaitCallback))
        End If

    End Function

    ''' <summary>
    ''' handle as an ID is beeing Recieved
    ''' </summary>
    ''' <param name="id"></param>
    ''' <returns></returns>
    Protected Overridable Async Function OnIDRecieved(ByVal id As IDResponse) As Task
        Try
            Dim Val As ObservableCacheBase(Of ObservableDocumentCache(Of TDocument).UniqueID, TDocument).CacheEntry
            ' Entries that are not loaded are skipped without being counted as failed. Only
            ' exceptions from the cache or the callback reach CountFailed.
            Val = Await _Cache.GetValueAsync(ObservableDocumentCache(Of TDocument).UniqueID.From(id))

            If Val.IsLoaded Then
                Await _Callback.Invoke(Val.GetValue)
            End If
        Catch ex As Exception
            log.Error(ex, "Error while Loading Item")
            CountFailed()
        End Try
    End Function
End Class
