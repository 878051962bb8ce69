' Loads database items into a queue of view models in batches, drawing on shared memory and disk
' caches where the settings allow. With the memory cache enabled, a first query fetches only each
' item's id, document ID and timestamp. Each item is then taken from memory or disk, or its id is
' queued. When the ID query completes, the queued ids are fetched in batches, each batch starting
' when the previous one reports done. Subclasses receive the queued view models through
' OnResultsReady, and after the first complete load later loads ask only for items newer than the
' largest timestamp seen.
Imports System.Collections.Concurrent
Imports System.Reactive.Linq
Imports System.Reactive.Threading.Tasks
Imports System.Runtime.Caching
Imports System.Threading
Imports Akavache
Imports Akavache.Sqlite3
Imports pelnevio.Common.DBAccess
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.DBAccess

Public MustInherit Class ReactiveItemLoader(Of TModel, TViewModel)
    Inherits GalaSoft.MvvmLight.ObservableObject
    Implements SqlQueryBalancerNew(Of ReactiveItemLoader(Of TModel, TViewModel).DatabaseItem).IQueryBalancerReciever,
        SqlQueryBalancerNew(Of TModel).IQueryBalancerReciever,
        IReactiveItemLoader

    ''' <summary>
    ''' Called with complete False at most once per load, when the queue first grows past
    ''' MaximumQueueSize, and with complete True when every batch has finished.
    ''' </summary>
    Protected MustOverride Sub OnResultsReady(mode As LoaderModes, complete As Boolean)
    Protected MustOverride Function MakeViewModel(model As TModel) As Task(Of TViewModel)
    Protected MustOverride Function GetKeyFromModel(model As TModel) As IDWrapper
    Protected MustOverride Sub OnDeleted(documentIDs As IEnumerable(Of String))
    Public ReadOnly Property Settings As ReactiveItemLoaderSettings

    Protected Sub New(sourceDB As CosmosDBBase, modelSelector As String, whereClause As String, Optional settings As ReactiveItemLoaderSettings = Nothing)
        If settings Is Nothing Then Me._Settings = ReactiveItemLoaderSettings.Default Else Me._Settings = settings
        Me._WhereClause = whereClause
        Me._ModelSelector = modelSelector
        Me._SourceDB = sourceDB

        ' Deletions go to OnDeleted, while new or updated items trigger another StartLoading,
        ' which in Update mode fetches only newer timestamps.
        WPFServiceLocator.Messenger.Register(Of CosmosDBBase.Watcher.DatabaseChangedMessage)(Me, AddressOf OnDatabaseChanged, False)
    End Sub

    Private Sub OnDatabaseChanged(obj As CosmosDBBase.Watcher.DatabaseChangedMessage)
        If obj.HasDeletedItems Then
            OnDeleted(obj.DeletedItems)
        End If

        If obj.HasNewOrUpdatedItems Then
            StartLoading()
        End If
    End Sub

    ''' <summary>
    ''' The aliases i, o and t match the DatabaseItem fields. For example, with where clause "c.a =
    ''' 1" in Update mode and largest timestamp 500, the filter becomes "(c.a = 1) AND
    ''' (c._INF.Timestamp &gt; 500)".
    ''' </summary>
    Private Function GetIDQuery() As String
        Dim Filter = _WhereClause

        If Mode = LoaderModes.Update Then
            Filter = $"({_WhereClause}) AND (c._INF.Timestamp > {_LargestTimestamp})"
        End If

        Return $"SELECT c.id as i, c._INF.DocumentID as o, c._INF.Timestamp as t FROM c WHERE {Filter}"
    End Function

    ''' <summary>
    ''' Update becomes Refresh, so the next ID query uses the full where clause instead of the
    ''' timestamp filter. Initial stays Initial.
    ''' </summary>
    Public Sub Reload()
        If Me._Mode = LoaderModes.Update Then
            Me._Mode = LoaderModes.Refresh
        End If

        Me._ElapsedTime = 0
        Me._ItemsQueue = New ConcurrentQueue(Of TViewModel)
        Me._IDS = New ConcurrentQueue(Of String)
        Me._ExpectedTotalCount = -1
        Me._LoadedFromCacheCount = 0
        Me._LoadedFromSourceCount = 0
        Me._FailedLoadCount = 0

        StartLoading()
    End Sub

    Public Sub StartLoading()
        ' Only a cache method that consults the caches loads the IDs first. Otherwise models come
        ' straight from the database.
        If Settings.UseMemoryCache Then
            Me._LoadIdsTask = _StartLoading()
        Else
            Me._LoadItemsTask = StartLoadingMissingItems(Me._WhereClause)
        End If
    End Sub

    Private _IDS As New ConcurrentQueue(Of String)
    Private _ItemsQueue As New ConcurrentQueue(Of TViewModel)
    Private _LoadItemsTask As Task
    Private _LoadIdsTask As Task
    Private _ModelSelector As String
    Private _SourceDB As CosmosDBBase
    Private _WhereClause As String

    Public ReadOnly Property ItemsQueue As ConcurrentQueue(Of TViewModel)
        Get
            Return _ItemsQueue
        End Get
    End Property

    Private _Notified As Boolean = False

    ''' <summary>
    ''' Suppose MaximumQueueSize is 50: the 51st item triggers the early OnResultsReady. Later items
    ''' do not trigger it again until OnDoneLoading clears _Notified.
    ''' </summary>
    Private Sub Enqueue(item As TViewModel)
        Me._ItemsQueue.Enqueue(item)

        If Not Me._Notified AndAlso Me._ItemsQueue.Count > Settings.MaximumQueueSize Then
            Me._Notified = True
            OnResultsReady(Mode, False)
        End If
    End Sub

    ''' <summary>
    ''' Only used for memory-cache hits, so the item counts as loaded from cache.
    ''' </summary>
    Private Sub AddViewModel(viewModel As TViewModel)
        Enqueue(viewModel)
        Interlocked.Increment(Me._LoadedFromCacheCount)
        RaisePropertyChanged(Function() LoadedFromCacheCount)
    End Sub

    ''' <summary>
    ''' Returns False while ids remain and starts the next batch query. Its completion calls back
    ''' here through RecieveModelUpdate. For example, 250 ids with MaximumFetchSize 100 give batches
    ''' of 100, 100 and 50, and the fourth call finds the queue empty and returns True.
    ''' </summary>
    Private Function AssertAllItemsLoaded() As Boolean
        If Me._IDS.Count > 0 Then
            Dim toLoad As New List(Of String)

            For i = 1 To Math.Min(Me._IDS.Count, Settings.MaximumFetchSize)
                Dim Current = ""
                ' Backslashes and double quotes are escaped because each id is placed inside a
                ' double-quoted string literal in the ARRAY_CONTAINS query below.
                If Me._IDS.TryDequeue(Current) Then toLoad.Add(Current.Replace("\", "\\").Replace("""", "\"""))
            Next

            Me._LoadItemsTask = StartLoadingMissingItems("ARRAY_CONTAINS([""" & String.Join(""",""", toLoad) & """],c.id)")
            Return False
        Else
            Return True
        End If
    End Function


    ''' <summary>
    ''' i is the item id and o its document ID, as selected by GetIDQuery. The memory cache is keyed
    ''' by o and the disk cache by i.
    ''' </summary>
    Public Class IDWrapper
        Public i As String
        Public o As String
    End Class
    Public Class DatabaseItem
        Inherits IDWrapper
        Public t As Long
    End Class


    ''' <summary>
    ''' Completion of the ID query. Elapsed time is set here, while RecieveModelUpdate adds each
    ''' later batch's time to it.
    ''' </summary>
    Public Sub RecieveUpdate(metrics As BalancerMetrics) Implements SqlQueryBalancerNew(Of DatabaseItem).IQueryBalancerReciever.RecieveUpdate
        If metrics.Done Then
            Me._ElapsedTime = metrics.ElapsedTime

            If AssertAllItemsLoaded() Then
                OnDoneLoading()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Initial applies before the first completed load, Update after it, and Refresh after Reload
    ''' until the next load completes.
    ''' </summary>
    Public Enum LoaderModes
        Initial
        Update
        Refresh
    End Enum

    ''' <summary>
    ''' Completion of either the direct model query or one id batch. Either way it hands off to
    ''' AssertAllItemsLoaded, which chains the next batch.
    ''' </summary>
    Private Sub RecieveModelUpdate(metrics As BalancerMetrics) Implements SqlQueryBalancerNew(Of TModel).IQueryBalancerReciever.RecieveUpdate
        If metrics.Done Then
            Me._ElapsedTime += metrics.ElapsedTime

            If AssertAllItemsLoaded() Then
                OnDoneLoading()
            End If
        End If
    End Sub

    Private Sub SetBusy(Optional busy As Boolean = True)
        [Set](Function() IsBusy, Me._IsBusy, busy)
    End Sub

    ''' <summary>
    ''' Refresh and Initial both settle into Update, so the next StartLoading in ID mode asks only
    ''' for newer timestamps.
    ''' </summary>
    Private Sub OnDoneLoading()
        OnResultsReady(Mode, True)
        Me._Notified = False
        SetBusy(False)

        If Me._Mode = LoaderModes.Initial OrElse Me._Mode = LoaderModes.Refresh Then
            Me._Mode = LoaderModes.Update
        End If
    End Sub

    Private _Mode As LoaderModes = LoaderModes.Initial
    Public ReadOnly Property Mode As LoaderModes
        Get
            Return Me._Mode
        End Get
    End Property


    Private Shared _DiskCache As IObjectBlobCache
    Private Shared _MemoryCache As System.Runtime.Caching.MemoryCache
    ''' <summary>
    ''' Shared fields belong to each closed generic type, so loaders with the same TModel and
    ''' TViewModel use one lazily created SQLite blob cache in the local app data folder.
    ''' </summary>
    Private Shared ReadOnly Property DiskCache As IObjectBlobCache
        Get
            'Initialize Akavache
            If _DiskCache Is Nothing Then _DiskCache = New SQLitePersistentBlobCache(IO.Path.Combine(WPFServiceLocator.LocalAppDataFolder, "test2.cache"), Nothing)
            Return _DiskCache
        End Get
    End Property

    Private Shared ReadOnly Property MemoryCache As ObjectCache
        Get
            If _MemoryCache Is Nothing Then _MemoryCache = System.Runtime.Caching.MemoryCache.Default
            Return _MemoryCache
        End Get
    End Property

    ''' <summary>
    ''' An entry counts only if its stored id i equals the current one. Under the same document ID a
    ''' different i misses, so the item falls through to disk or the source. Any exception, such as
    ''' a failed cast, also yields Nothing.
    ''' </summary>
    Private Function TryGetFromMemory(id As IDWrapper) As TViewModel
        Try
            If Settings.UseMemoryCache AndAlso MemoryCache.Contains(id.o) Then
                Dim cacheItem = CType(MemoryCache.Get(id.o), ViewModelCacheWrapper)
                If cacheItem.ID.i = id.i Then Return cacheItem.Item
            End If
        Catch ex As Exception

        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Pairs a cached item with its IDWrapper so a lookup can confirm the entry belongs to the same
    ''' item id.
    ''' </summary>
    Public Class CacheWrapper(Of T)
        Public Item As T
        Public ID As IDWrapper

        Public Sub New(item As T, iD As IDWrapper)
            Me.Item = item
            Me.ID = iD
        End Sub
    End Class

    Public Class ModelCacheWrapper
        Inherits CacheWrapper(Of TModel)

        Public Sub New(item As TModel, iD As IDWrapper)
            MyBase.New(item, iD)
        End Sub
    End Class
    Public Class ViewModelCacheWrapper
        Inherits CacheWrapper(Of TViewModel)

        Public Sub New(item As TViewModel, iD As IDWrapper)
            MyBase.New(item, iD)
        End Sub
    End Class

    ''' <summary>
    ''' A view model that comes back Nothing is dropped and counted in neither total. The caller
    ''' learns this through the False result.
    ''' </summary>
    Private Async Function TryAddModel(model As TModel, fromCache As Boolean) As Task(Of Boolean)
        Dim viewModel = Await MakeViewModel(model)

        If viewModel IsNot Nothing Then
            Enqueue(viewModel)

            If fromCache Then
                Interlocked.Increment(Me._LoadedFromCacheCount)
                RaisePropertyChanged(Function() LoadedFromCacheCount)
            Else
                Interlocked.Increment(Me._LoadedFromSourceCount)
                RaisePropertyChanged(Function() LoadedFromSourceCount)
            End If

            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Results arrive one by one in RecieveResult(DatabaseItem), and completion arrives in
    ''' RecieveUpdate.
    ''' </summary>
    Private Async Function _StartLoading() As Task

        Dim databaseBalancer = _SourceDB.GetBalancerNew(Of DatabaseItem)(GetIDQuery, Me)
        Await databaseBalancer.GetResults()
    End Function


    ''' <summary>
    ''' The largest timestamp is tracked so the next Update-mode ID query skips items already seen.
    ''' The lookup order is memory, then disk, then queueing the id for a source fetch.
    ''' </summary>
    Public Async Function RecieveResult(item As DatabaseItem) As Task(Of Boolean) Implements SqlQueryBalancerNew(Of DatabaseItem).IQueryBalancerReciever.RecieveResult
        If Me._LargestTimestamp < item.t Then Me._LargestTimestamp = item.t

        Dim fromMemory = TryGetFromMemory(item)

        If fromMemory IsNot Nothing Then
            AddViewModel(fromMemory)
        ElseIf Not Settings.UseDiskCache Then
            Me._IDS.Enqueue(item.i)
        Else
            Dim FromDisk = Await TryGetFromDisk(item)

            If FromDisk Is Nothing Then
                Me._IDS.Enqueue(item.i)
            Else
                Await TryAddModel(FromDisk, True)
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Results arrive in RecieveResult(TModel), and completion arrives in RecieveModelUpdate.
    ''' </summary>
    Public Async Function StartLoadingMissingItems(whereClause As String) As Task
        Dim modelBalancer = _SourceDB.GetBalancerNew(Of TModel)($"SELECT {_ModelSelector} FROM c WHERE {whereClause}", Me)
        Await modelBalancer.GetResults()
    End Function

    Public Async Function RecieveResult(item As TModel) As Task(Of Boolean) Implements SqlQueryBalancerNew(Of TModel).IQueryBalancerReciever.RecieveResult
        Dim Added = Await TryAddModel(item, False)

        ' Only models built into view models are written to disk. Their key is the i from
        ' GetKeyFromModel, the same key TryGetFromDisk reads with.
        If Added AndAlso Settings.UseDiskCache Then
            Await DiskCache.InsertObject(Of TModel)(GetKeyFromModel(item).i, item).ToTask()
        End If

        Return Added
    End Function

    Private _Busy As Boolean
    Private _LargestTimestamp As Long

    Public ReadOnly Property IsBusy As Boolean = False Implements IReactiveItemLoader.IsBusy
    Private _ElapsedTime As Long
    Public ReadOnly Property ExpectedTotalCount As Long = -1 Implements IReactiveItemLoader.ExpectedTotalCount
    Public ReadOnly Property FailedLoadCount As Long Implements IReactiveItemLoader.FailedLoadCount
    Public ReadOnly Property LoadedFromCacheCount As Long Implements IReactiveItemLoader.LoadedFromCacheCount
    Public ReadOnly Property LoadedFromSourceCount As Long Implements IReactiveItemLoader.LoadedFromSourceCount
    ''' <summary>
    ''' Failed loads count toward progress, so LoadedCount can reach the expected total even when
    ''' some items are missing.
    ''' </summary>
    Public ReadOnly Property LoadedCount As Long Implements IReactiveItemLoader.LoadedCount
        Get
            Return Me._LoadedFromCacheCount + Me._LoadedFromSourceCount + Me._FailedLoadCount
        End Get
    End Property

    ''' <summary>
    ''' Reload resets the expected total to -1, which marks progress as indeterminate.
    ''' </summary>
    Public ReadOnly Property IsIndeterminate As Boolean Implements IReactiveItemLoader.IsIndeterminate
        Get
            Return Me._ExpectedTotalCount = -1
        End Get
    End Property

    Private disposedValue As Boolean

    ''' <summary>
    ''' The factory returns Nothing, so a missing key gives Nothing, and so does any exception. The
    ''' caller then queues the id for a source fetch.
    ''' </summary>
    Private Async Function TryGetFromDisk(id As IDWrapper) As Task(Of TModel)
        Try

            If Settings.UseDiskCache Then
                Return Await DiskCache.GetOrCreateObject(Of TModel)(id.i, Function() Nothing).ToTask()
            End If

        Catch ex As Exception

        End Try

        Return Nothing
    End Function

End Class
