' Caches database documents of one type by document ID and hands out live view-model collections
' keyed by a query expression. Documents come in three ways: the optional preload query, each
' collection's loader, and database change notifications received in IdentityDiscovered, which
' runs because the constructor registers the cache as a listener. Preloaded and collection-loaded
' documents always go through AddToCache. Discovered documents go through it only when already
' cached or accepted by a collection. Subclasses hook relational caching into _OnAddedToCache and
' _OnRemovedFromCache. Single lookups go through a nested observable cache that loads from the
' database on a miss.
Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports ObservableObject = GalaSoft.MvvmLight.ObservableObject
Imports Pelnevio.Common.Logging
Imports Pelnevio.Common.Utilities
Imports Pelnevio.Common.Utilities.DBItemMessages
Imports Pelnevio.Common.Utilities.Json
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.todoService.DBAccess
Imports pelnevio.todoService.DBAccess.CosmosDBBase
Imports pelnevio.todoService.Syrenia.Expressions

''' <summary>
''' Subclasses must implement _AssertDefinition, which decides which discovered identities belong to
''' this cache.
''' </summary>
Public MustInherit Class DBItemCacheBase(Of TDocument As IDBItem)
    Implements IDatabaseListener
    Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger)

    ''' <summary>
    ''' Protected so the nested collection and document-cache classes can reach the database for
    ''' loading.
    ''' </summary>
    Protected _Database As CosmosDBBase
    Private _Factory As DBItemFactory(Of TDocument)
    ''' <summary>
    ''' Maps "key#expression" strings to collections of any view-model type, so one cache serves
    ''' many differently typed collections.
    ''' </summary>
    Private _Collections As ConcurrentDictionary(Of String, ObjectCollectionBase)

    Private ReadOnly Property Collections As ConcurrentDictionary(Of String, ObjectCollectionBase)
        Get
            If _Collections Is Nothing Then
                _Collections = New ConcurrentDictionary(Of String, ObjectCollectionBase)
            End If
            Return _Collections
        End Get
    End Property

    Private _PreloadQuery As RootExpression
    Private _Preloader As DBDocumentLoader(Of TDocument)

    ''' <summary>
    ''' Attaching the listener here means IdentityDiscovered can start receiving identities as soon
    ''' as the base constructor runs. Without a preload expression no preloader is ever built.
    ''' </summary>
    Protected Sub New(database As CosmosDBBase, factory As DBItemFactory(Of TDocument), Optional preloadExpression As RootExpression = Nothing)
        _Database = database
        _Factory = factory
        Me._Database.AttachListener(Me)
        _PreloadQuery = preloadExpression
        _ItemCache = New ConcurrentDictionary(Of String, TDocument)
    End Sub

    'this is not threadsafe but doesn't really matter, at most some more DB-Trafic get's generated.
    Public ReadOnly Property Preloader As DBDocumentLoader(Of TDocument)
        Get
            ' Built only on first access and only when a preload query was supplied, so Preloader
            ' returns Nothing otherwise.
            If _Preloader Is Nothing AndAlso _PreloadQuery IsNot Nothing Then
                _Preloader = _Database.GetDBItemLoader(Of TDocument)(_PreloadQuery, AddressOf OnPreloadItem, _Factory)
            End If
            Return _Preloader
        End Get
    End Property

    ''' <summary>
    ''' Adds synchronously and returns a finished task to fit the loader's async callback signature.
    ''' </summary>
    Private Function OnPreloadItem(item As TDocument) As Task
        AddToCache(item)

        Return Task.CompletedTask
    End Function

    Public ReadOnly Property Factory As DBItemFactory(Of TDocument)
        Get
            Return _Factory
        End Get
    End Property

    ''' <summary>
    ''' Returns a shared collection for the same key and expression, and runs OnRevisit on it each
    ''' time. On failure with retryonError set, it drops the cached entry and rebuilds once with
    ''' retrying disabled. A second failure is wrapped and thrown.
    ''' </summary>
    Public Function GetCollection(Of TViewModel As {ViewModelBase})(
                                 exp As RootExpression,
                                 factory As ObjectCollection(Of TViewModel).ViewModelFactoryDelegateAsync,
                                 retryonError As Boolean, keepUnique As Boolean,
                                 loadedHandler As DBDocumentLoader(Of TDocument).LoadedHandlerDelegate,
                                 Optional key As String = "") As ObjectCollection(Of TViewModel)

        ' A fresh GUID key makes the cache key unique, so dynamic expressions or disabled caching
        ' always get a new collection. The new collection still goes into Collections and so still
        ' receives discovered items.
        If exp.IsDynamic OrElse TodoServiceLocator.NoCollectionCaching Then
            key = Guid.NewGuid().ToString
        End If

        ' For example, key "open" with an expression whose text is "X" gives "open#X". An empty
        ' key gives "#X".
        Dim cacheKey As String = key & "#" & exp.ToString
        If Not Me.Collections.ContainsKey(cacheKey) Then
            log.Debug($"Creating Collection with Key {key} / {cacheKey}", Nothing)
            Me.Collections(cacheKey) = New _
                        ObjectCollection(Of TViewModel)(Me, exp, factory, keepUnique)
        Else
            log.Debug($"Revisiting Collection with Key {key} / {cacheKey}", Nothing)
        End If

        Try
            ' Reading Loader creates the loader on first use. The caller's handler is added on
            ' every call, revisits included.
            Collections(cacheKey).Loader.AddLoadedHandler(loadedHandler)
            Me.Collections(cacheKey).OnRevisit()
            ' If the same cache key was first used with another view-model type, this cast throws
            ' and the catch block rebuilds the entry for the requested type.
            Return DirectCast(Me.Collections(cacheKey), ObjectCollection(Of TViewModel))

        Catch ex As Exception
            If Not retryonError Then
                Throw New Exception("Getting Collection Failed after Retry", ex)
            Else
                Dim temp As ObjectCollectionBase = Nothing
                ' TryRemove fails when another caller has already removed the entry, and then no
                ' retry is made.
                If Me.Collections.TryRemove(cacheKey, temp) Then
                    log.Warn(ex, "Collection Cache Must be Cleaned - Retrying", Nothing)
                    Return GetCollection(Of TViewModel)(exp, factory, False, keepUnique, loadedHandler, key)
                Else
                    Throw New Exception("Collection was not in Cache", ex)
                End If
            End If

        End Try
    End Function

    'for keeping track of the Cache and actively loading pending changes
    Private ReadOnly Property DocumentCache As ObservableDocumentCache
        Get
            ' Created on first use; it backs GetItemAsync only and is separate from ItemCache.
            If _DocumentCache Is Nothing Then
                _DocumentCache = New ObservableDocumentCache(Me)
            End If
            Return Me._DocumentCache
        End Get
    End Property
    ''' <summary>
    ''' Keyed by DocumentID, so a newer instance with the same ID replaces the older one.
    ''' </summary>
    Private _ItemCache As ConcurrentDictionary(Of String, TDocument)
    Private _DocumentCache As ObservableDocumentCache

    Public ReadOnly Property ItemCache As ConcurrentDictionary(Of String, TDocument)
        Get
            Return _ItemCache
        End Get
    End Property

    ''' <summary>
    '''     A simple Document-Cache, acts as an adaper between the observable Cache and the Database / Commonded API
    ''' </summary>
    Private Class ObservableDocumentCache
        Inherits ObservableCacheBase(Of String, TDocument)

        Private _Source As DBItemCacheBase(Of TDocument)

        Public Sub New(source As DBItemCacheBase(Of TDocument))
            MyBase.New(False)
            _Source = source
        End Sub

        ''' <summary>
        ''' On a miss, loads the document through the cache's factory by turning the key back into
        ''' an identity. The loaded document is not placed in ItemCache.
        ''' </summary>
        Protected Overrides Function _LoadValueAsync(key As String) As Task(Of TDocument)
            Return _Source._Database.LoadAsync(Of TDocument)(DatabaseObjectIdentity.FromId(key), _Source._Factory)
        End Function
    End Class

    Friend Function IsInCache(item As TDocument) As Boolean
        ' Matches by document ID only, not by instance.
        Return ItemCache.ContainsKey(item.CurrentID.DocumentID)
    End Function

    Friend Sub AddToCache(item As TDocument)
        ' AddOrUpdate's update function returns the new item, so an existing entry is replaced.
        ' _OnAddedToCache fires for both inserts and replacements.
        _OnAddedToCache(Me.ItemCache.AddOrUpdate(item.CurrentID.DocumentID, item, Function(x, y) item))
    End Sub

    Friend Sub RemoveFromCache(id As DatabaseObjectIdentity)
        Dim removed As TDocument = Nothing
        ' The hook runs only when an entry was really removed, so unknown IDs are ignored.
        If Me.ItemCache.TryRemove(id.DocumentID, removed) Then
            _OnRemovedFromCache(removed)
        End If
    End Sub

    ''' <summary>
    '''     This Method is triggered after an Item has been removed from the Cache (Unloaded). It allows for caching of
    '''     Relational Data
    ''' </summary>
    ''' <param name="removedItem"></param>
    Public Overridable Sub _OnRemovedFromCache(removedItem As TDocument)

    End Sub

    ''' <summary>
    '''     This Method is triggered after an Item has been added to the Cache. It allows for caching of
    '''     Relational Data
    ''' </summary>
    ''' <param name="addedItem"></param>
    Public Overridable Sub _OnAddedToCache(addedItem As TDocument)
    End Sub

    ''' <summary>
    ''' Returning False makes IdentityDiscovered ignore the identity entirely.
    ''' </summary>
    Protected MustOverride Function _AssertDefinition(def As String) As Boolean

    ''' <summary>
    '''     This Function handles Changes in the Database due to Cloud-Synchronization and Discovery of new Items.
    ''' </summary>
    ''' <param name="id"></param>
    Public Async Sub IdentityDiscovered(id As DatabaseObjectIdentity) Implements IDatabaseListener.IdentityDiscovered
        ' As an Async Sub it returns to the database at the first Await, so the caller cannot wait
        ' for processing to finish.
        If _AssertDefinition(id.DefinitionID) Then
            ' Only Current counts as a live document. Every other status is handled as a removal.
            Select Case id.DocumentStatus
                Case DocumentStati.Current
                    Dim currentItem = Await Me._Database.LoadAsync(Of TDocument)(id, _Factory)

                    ' Each collection drops its old view models for the document and re-inserts
                    ' them only if its expression still matches. The array holds one flag per
                    ' collection.
                    Dim added As Boolean() = Await Task.WhenAll(Collections.Values.Select(Function(
                                                                                              Collection As ObjectCollectionBase) _
                                                                                          Collection.TryAddNewItem(
                                                                                              currentItem)))

                    ' Unrelated documents are not cached. For example, an uncached document with
                    ' collection flags {False, True} gets cached and signalled. With {False,
                    ' False} nothing happens.
                    If Me.IsInCache(currentItem) OrElse added.Any(Function(b) b) Then

                        Me.AddToCache(currentItem)

                        id.SendUpdateSignalVia(TodoServiceLocator.GetService(Of GalaSoft.MvvmLight.Messaging.IMessenger)())
                    End If

                Case Else
                    ' Removes the document from ItemCache and from every collection, whatever the
                    ' collection's expression.
                    Me.RemoveFromCache(id)

                    For Each collection In Me.Collections.Values
                        collection.RemoveById(id)
                    Next
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Not generic over the view model, so collections of different view-model types can share one
    ''' dictionary.
    ''' </summary>
    Public MustInherit Class ObjectCollectionBase
        Inherits ObservableObject

        Protected _Cache As DBItemCacheBase(Of TDocument)
        Protected _Expression As RootExpression
        Protected _Loader As DBDocumentLoader(Of TDocument)

        Protected Friend MustOverride Function TryAddNewItem(item As TDocument) As Task(Of Boolean)
        Protected MustOverride Function OnItemLoaded(item As TDocument) As Task
        Public MustOverride Sub RemoveById(id As DatabaseObjectIdentity)
        Friend MustOverride Sub OnRevisit()

        Protected Sub New(cache As DBItemCacheBase(Of TDocument), expression As RootExpression)
            _Cache = cache
            _Expression = expression
        End Sub

        Public ReadOnly Property Loader As DBDocumentLoader(Of TDocument)
            Get
                ' The loader feeds each document to OnItemLoaded. Registering _PostUpdates
                ' releases the held-back change notifications once loading completes.
                If _Loader Is Nothing Then
                    _Loader = New DBDocumentLoader(Of TDocument)(_Cache._Database, _Expression,
                                                                 AddressOf OnItemLoaded, _Cache._Factory)

                    _Loader.AddLoadedHandler(AddressOf _PostUpdates)
                End If

                Return _Loader
            End Get
        End Property

        Protected MustOverride Sub _DelayUpdates()
        Protected MustOverride Sub _PostUpdates()
    End Class

    Public Class ObjectCollection(Of TViewModel As ViewModelBase)
        Inherits ObjectCollectionBase

        ''' <summary>
        ''' One document may yield several view models or none, which is why removal matches by ID
        ''' across the whole list.
        ''' </summary>
        Public Delegate Function ViewModelFactoryDelegateAsync(model As TDocument) As Task(Of IEnumerable(Of TViewModel))

        Private _Factory As ViewModelFactoryDelegateAsync

        ''' <summary>
        ''' Set while the initial load runs, and inserts go through it instead of _Objects. Nothing
        ''' means inserts notify immediately.
        ''' </summary>
        Private _DelayedCollection As ObservableCollectionEx(Of TViewModel)
        Private _Objects As ObservableCollectionEx(Of TViewModel)

        Private _KeepUnique As Boolean = False

        Public Sub New(cache As DBItemCacheBase(Of TDocument), expression As RootExpression,
                       factory As ViewModelFactoryDelegateAsync, keepUnique As Boolean)
            MyBase.New(cache, expression)
            Me._Factory = factory
            Me._KeepUnique = keepUnique
        End Sub

        Friend Overrides Sub OnRevisit()
            ' Reading Objects here starts loading if the collection was never read before.
            For Each ChildViewModel As ViewModelBase In Me.Objects
                ChildViewModel.OnRevisit()
            Next
        End Sub

        Protected Overrides Sub _DelayUpdates()
            ' The returned object holds notifications back until _PostUpdates disposes it.
            _DelayedCollection = _Objects.DelayNotifications()
        End Sub

        Protected Overrides Sub _PostUpdates()
            If _DelayedCollection IsNot Nothing Then
                _DelayedCollection.Dispose()
                _DelayedCollection = Nothing
            End If
        End Sub

        ''' <summary>
        ''' The Objects in the Collection
        ''' </summary>
        ''' <returns></returns>
        Public ReadOnly Property Objects As ObservableCollectionEx(Of TViewModel)
            Get
                ' The notification delay must be set before StartLoading, so items loaded during
                ' the first fill go through the delayed collection.
                If _Objects Is Nothing Then
                    _Objects = New ObservableCollectionEx(Of TViewModel)
                    _DelayUpdates()

                    'Start the Loading of the Items in the Collection
                    'this might initiate Load for some Prerequisites
                    Me.Loader.StartLoading()
                End If

                Return _Objects
            End Get
        End Property

        ''' <summary>
        '''     Causes a Reload of the Collection, must first be cleared
        ''' </summary>
        Public Async Function RefreshAsync() As Task
            ' Clearing first keeps reloaded items from being duplicated. After the first load no
            ' delay is active, so reloaded items notify one by one.
            Me.Objects.Clear()
            Await Me.Loader.Reload()
        End Function

        ''' <summary>
        '''     Renews the Object. All Components of the Collection will be rebuilt upon next access
        ''' </summary>
        Public Sub Renew()
            ' Dropping both lets the next Objects read build a new list and loader. Raising the
            ' change makes bindings re-read Objects, which starts that load.
            _Objects = Nothing
            _Loader = Nothing
            RaisePropertyChanged(NameOf(Objects))
        End Sub

        ''' <summary>
        '''     Removes an Object from the Collection
        ''' </summary>
        ''' <param name="id"></param>
        Public Overrides Sub RemoveById(id As DatabaseObjectIdentity)
            ' Removes every view model matching the identity, since one document can produce
            ' several.
            Objects.RemoveAll(Function(item) item.MatchID(id))
        End Sub

        ''' <summary>
        ''' Caching before inserting means documents reached only through this collection still land
        ''' in ItemCache.
        ''' </summary>
        Protected Overrides Async Function OnItemLoaded(item As TDocument) As Task
            'might or might not be cached if this collection makes up the only copy.
            _Cache.AddToCache(item)

            Await InsertAsync(item)
        End Function

        Private Async Function InsertAsync(item As TDocument) As Task
            For Each ChildModel In Await _Factory(item)
                If _DelayedCollection IsNot Nothing Then
                    _DelayedCollection.Add(ChildModel)
                Else
                    _Objects.Add(ChildModel)
                End If
            Next
        End Function

        Protected Friend NotOverridable Overrides Async Function TryAddNewItem(item As TDocument) As Task(Of Boolean)
            ' Removing first makes an updated document replace its old view models instead of
            ' duplicating them. A document that no longer matches simply drops out, and False is
            ' returned.
            Me.RemoveById(item.CurrentID)

            ' With the ReturnFalse fallback, an expression that cannot be evaluated counts as no
            ' match.
            If Await Me._Expression.MatchAsync(item, ExpressionBase.FallbackResults.ReturnFalse) Then
                Await InsertAsync(item)
                Return True
            Else
                Return False
            End If

        End Function
    End Class


#Region "Object Centric Methods"

    ''' <summary>
    '''     Saves the Document to the Database
    ''' </summary>
    Public Async Function Save(
                              ObjectToSave As TDocument, Optional newStatus As DocumentStati = DocumentStati.Current) _
        As Task(Of String)

        ' Returns the new DatabaseID on success with Current status, an empty string on success
        ' with any other status, and a "#"-prefixed message on failure. Callers tell errors apart
        ' by the leading "#". Only a Current save updates the identity and sends the Stored
        ' message.
        Dim result = Await _Database.SaveAsync(ObjectToSave, newStatus)
        Dim objectID As String = ""
        If result.Success Then
            If newStatus = DocumentStati.Current Then
                ObjectToSave.CurrentID.DatabaseID = result.DatabaseID
                Stored.Send(ObjectToSave.CurrentID, Nothing)
                objectID = result.DatabaseID
            End If
        Else
            Return If(result.LastException Is Nothing,
                      "#Saving failed. Reason Unknown",
                      "#" & result.LastException.Message)
        End If

        Return objectID
    End Function

    ''' <summary>
    '''     Creates a new Document object with presupplied ID and Data (which itself may contain a new ID)
    '''     the Object will not be stored by default, nor will it be explictly placed into cache
    ''' </summary>
    ''' <param name="id">Designated Identity of the new Object</param>
    ''' <param name="data">Data used to fill the object before returning</param>
    Public Async Function CreateNewAsync(
                                        id As String, Optional data As Newtonsoft.Json.Linq.JObject = Nothing) _
        As Task(Of TDocument)

        ' Builds the document from the identity alone or from the identity plus the given JSON. It
        ' is neither saved nor cached here.
        Dim info As DocumentInfo
        If data IsNot Nothing Then
            info = New DocumentInfo(DatabaseObjectIdentity.MakeNew(id), data)
        Else
            info = New DocumentInfo(DatabaseObjectIdentity.MakeNew(id))
        End If

        Return Await Factory.CreateAsync(info)
    End Function

#End Region

#Region "Entity Retrieval"

    ''' <summary>
    '''     Retrieves an object from cache. Loads from DB if not in Cache.
    ''' </summary>
    ''' <param name="documentID">Document ID to load</param>
    ''' <returns></returns>
    Public Async Function GetItemAsync(documentID As String) As Task(Of TDocument)
        ' Goes through the observable document cache, which loads on a miss. The result is not
        ' added to ItemCache.
        Return (Await Me.DocumentCache.GetValueAsync(documentID)).GetValue
    End Function

    ''' <summary>
    '''     Finds the First Matching Item in Database or Cache and Retrieves it.
    '''     Will Load from Database if items have to be retrieved.
    ''' </summary>
    ''' <param name="query">Query to Use to locate items</param>
    ''' <returns></returns>
    Public Async Function FindFirstAsync(query As String) As Task(Of TDocument)
        Try

            ' Only the first returned identity is used, in whatever order the database returns
            ' them. No match yields Nothing.
            Dim ids As IEnumerable(Of DatabaseObjectIdentity) = Await Me._Database.LoadIdsWhereAsync(query)
            If ids.Count = 0 Then
                Return Nothing
            Else
                Return Await Me.GetItemAsync(ids.First.DocumentID)
            End If
        Catch ex As Exception
            ' Logs with the query text and rethrows, so callers still see the failure.
            log.Error(ex, $"Error finding Item with query {query}", Nothing)
            Throw ex
        End Try
    End Function

#End Region

End Class
