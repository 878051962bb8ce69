' Wraps one collection of a Cosmos DB database in a base class. Each instance builds a
' CosmosDBAccessProvider with itself as the request logger, and most reads, writes, attachment
' calls and queries go to that provider with the collection name filled in. SaveAsync builds each
' document's metadata from the shared PacketStamp, so SignIn must run before writing. StartSession
' writes a session document and pings until it learns the database time. It then starts a Watcher
' that polls for newer documents and broadcasts each batch through the messenger. DBDocumentLoader
' turns loaded raw documents into items through a factory and runs the per-item callbacks in bulk
' once loading is done.
Imports System.ComponentModel
Imports System.Net
Imports System.Threading
Imports System.Collections.Concurrent

Imports GalaSoft.MvvmLight
Imports GalaSoft.MvvmLight.Extras
Imports GalaSoft.MvvmLight.Messaging
Imports Microsoft.Azure.Documents
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports pelnevio.Common.DBAccess
Imports pelnevio.todoService.DBAccess.Expressions
Imports pelnevio.todoService.ServiceModel
Imports pelnevio.todoService.Syrenia.Expressions
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.Logging
Imports Microsoft.Azure.Documents.Client
Imports pelnevio.Common.Utilities.Json
Imports pelnevio.Common.Utilities.DBItemMessages
Imports pelnevio.todoService.Definition
Imports pelnevio.todoService.Enumerations
Imports pelnevio.todoService.Syrenia

Public MustInherit Class CosmosDBBase
    Implements INotifyPropertyChanged
    Implements IDatabaseLogger
    Private Shared ReadOnly log As LogService = New LogService(NLog.LogManager.GetCurrentClassLogger)
    ''' <summary>
    ''' Created in each constructor with this instance as its IDatabaseLogger, so response status
    ''' codes come back through CountRequest.
    ''' </summary>
    Protected _AccessProvider As CosmosDBAccessProvider
    Protected _CollectionName As String
    Private _Config As CosmosDBConfigBase
    Private _Messenger As IMessenger
    Private _Cache As IOfflineCache(Of String)
    ''' <summary>
    ''' Lower-cased "database-collection" key, used as the messenger token so that Deleted messages
    ''' reach only the instance for that collection.
    ''' </summary>
    Private _ID As String
    Public ReadOnly Property ID As String
        Get
            Return _ID
        End Get
    End Property
    Public Function PutDocumentAsync(doc As Object) As Task(Of Integer)
        Return _AccessProvider.WriteItemAsync(_CollectionName, doc)
    End Function
    Public Function CreateNewAsync(Optional dedicatedThroughput As Integer = -1) As Task(Of Boolean)
        Return _AccessProvider.CreateTodoCollection(_CollectionName, dedicatedThroughput)
    End Function
    Public Function ListAttachments(id As String) As Task(Of IEnumerable(Of Attachment))
        Return _AccessProvider.ListAttachments(id, _CollectionName)
    End Function
    Public Function GetAttachments(Of TAttachment As CosmosDBAccessProvider.AttachmentBase)(id As String, factory As Func(Of CosmosDBAccessProvider.AttachmentBase, TAttachment)) As Task(Of List(Of TAttachment))
        Return _AccessProvider.ListAttachments(Of TAttachment)(id, _CollectionName, factory)
    End Function
    Public Function DeleteEverything() As Task(Of Long)
        Return _AccessProvider.TruncateCollection(_CollectionName)
    End Function
    ''' <summary>
    ''' Feeds the whole collection, with no filter, through the callback using the provider's raw
    ''' document feed.
    ''' </summary>
    Public Function ForAllDocumentsAsync(Of TResult)(callback As CosmosDBAccessProvider.RawJSONProcessorAsync(Of TResult)) As Task(Of List(Of ExceptionWrapper(Of TResult)))
        Return _AccessProvider.RawDocumentFeed(_CollectionName, callback, "SELECT * FROM c")
    End Function
    Public Function UniqID(Of T)(name As String, factory As UniqIDFactory(Of T)) As Task(Of T)
        Return _AccessProvider.GetUniqueID(_CollectionName, name, factory)
    End Function
    ''' <summary>
    ''' Throws until SignIn has run, so SaveAsync and StartSession fail early instead of sending a
    ''' request without user and client identity.
    ''' </summary>
    Friend Shared ReadOnly Property Stamp As PacketStamp
        Get
            If (_Stamp Is Nothing) Then Throw New BackendException("Stamp Instance was not prepared - writing Request denied")
            Return _Stamp
        End Get
    End Property
    Private Shared _Stamp As PacketStamp
    ''' <summary>
    ''' Shared across all instances, so one sign-in stamps the writes of every collection. It also
    ''' sets ServiceObject.CreatorID to the same user ID, and calling it again replaces the stamp.
    ''' </summary>
    Public Shared Sub SignIn(accessPoint As String, userID As String, clientID As String)
        _Stamp = New PacketStamp() With {.AccessPoint = accessPoint, .ClientID = clientID, .UserID = userID}
        ServiceObject.CreatorID = _Stamp.UserID
    End Sub
    ''' <summary>
    ''' Stays 0 until the first successful ping in StartSession; the Watcher takes it as its
    ''' starting timestamp.
    ''' </summary>
    Private _CurrentDBTime As Long = 0L
    Public ReadOnly Property CurrentDBTime As Long
        Get
            Return _CurrentDBTime
        End Get
    End Property
    ''' <summary>
    ''' Seeds the _LatestTimestamp field declared further down from CurrentDBTime on first read. If
    ''' CurrentDBTime is still 0 too, the field stays 0 and is seeded again on a later read.
    ''' </summary>
    Private ReadOnly Property LatestTimestamp As Long
        Get
            If (_LatestTimestamp = 0L) Then _LatestTimestamp = CurrentDBTime
            Return _LatestTimestamp
        End Get
    End Property
    ''' <summary>
    ''' Makes StartSession return at once when a session loop is already running; the ping loop
    ''' keeps going while it is True.
    ''' </summary>
    Private _Pinging As Boolean = False

    ''' <summary>
    ''' Full constructor: initialises DBResponseMessage with the messenger and, when a messenger is
    ''' given, registers for Deleted messages under this instance's ID token, so a matching message
    ''' deletes the named document.
    ''' </summary>
    Public Sub New(config As CosmosDBConfigBase, collectionName As String, localCache As IOfflineCache(Of String), messenger As IMessenger)
        log.Debug("Creating CosmosDB", Nothing)
        _Config = config
        DBResponseMessage.Init(messenger)
        _Messenger = messenger
        _CollectionName = collectionName
        _ID = $"{config.DatabaseName}-{_CollectionName}".ToLower()
        If _Messenger IsNot Nothing Then _Messenger.Register(Of Deleted)(Me, _ID, AddressOf DeleteMessageRecieved, False)
        _Cache = localCache
        _AccessProvider = New CosmosDBAccessProvider(config, localCache, Me)
        ' The default formatter is shared, so every instance overwrites it with the same lazily
        ' built formatter.
        ExpressionBase.DefaultFormatter = ExpressionFormatter
    End Sub

    ''' <summary>
    ''' Constructor without cache or messenger: uses NoCache.Singleton and leaves _Messenger as
    ''' Nothing, so AttachListener registers nothing and DBResponseMessage is not initialised here.
    ''' </summary>
    Public Sub New(config As CosmosDBConfigBase, collectionName As String)
        _Config = config
        _CollectionName = collectionName
        _ID = $"{config.DatabaseName}-{_CollectionName}".ToLower()
        _Cache = NoCache.Singleton
        _AccessProvider = New CosmosDBAccessProvider(config, NoCache.Singleton, Me)
        ExpressionBase.DefaultFormatter = ExpressionFormatter
    End Sub

    ''' <summary>
    ''' Receives a DatabaseObjectIdentity for each change the Watcher reports, once registered
    ''' through AttachListener.
    ''' </summary>
    Public Interface IDatabaseListener
        Sub IdentityDiscovered(id As DatabaseObjectIdentity)
    End Interface
    ''' <summary>
    ''' Registers IdentityDiscovered for DatabaseObjectIdentity messages without a token, so the
    ''' listener receives identities sent through this messenger by any sender.
    ''' </summary>
    Public Sub AttachListener(listener As IDatabaseListener)
        If Not (_Messenger Is Nothing) Then
            _Messenger.Register(Of DatabaseObjectIdentity)(listener, AddressOf listener.IdentityDiscovered, False)
        End If
    End Sub
    Public Function Test() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Reads one document by database ID and document ID, deserialised to T by the provider; an
    ''' empty dbID throws ArgumentNullException before any request is made.
    ''' </summary>
    Public Function GetItemById(Of T)(dbID As String, docID As String) As Task(Of T)
        If (dbID = "") OrElse (dbID = "") Then Throw New ArgumentNullException("dbID")
        Return _AccessProvider.GetItemAsync(Of T)(dbID, _CollectionName, docID)
    End Function
    ''' <summary>
    ''' Callback for the raw feed in QueryJsonString: returns each document's JSON unchanged so the
    ''' results can be joined into one array.
    ''' </summary>
    Private Function JsonStitcher(id As String, json As String) As Task(Of String)
        Return Task.FromResult(json)
    End Function
    ''' <summary>
    ''' {0} is the sub-object array under _DAT, {1} the definition ID and {2} the sub-object's
    ''' _objectid; only documents with DocumentStatus 1 are joined. FindSubObject checks {0} as an
    ''' identifier and escapes {1} and {2}.
    ''' </summary>
    Private Const _SUBOBJECTQUERY As String = "SELECT c._INF.DocumentID, subobject FROM c JOIN subobject IN c._DAT.{0} WHERE c._INF.DefinitionID = '{1}' AND c._INF.DocumentStatus = 1 AND subobject._objectid = '{2}'"
    ''' <summary>
    ''' {3} takes the field list from MakeSubObjectFields in place of the document ID and the whole
    ''' sub-object.
    ''' </summary>
    Private Const _SUBOBJECTQUERYWITHFIELDS As String = "SELECT {3} FROM c JOIN subobject IN c._DAT.{0} WHERE c._INF.DefinitionID = '{1}' AND c._INF.DocumentStatus = 1 AND subobject._objectid = '{2}'"
    ''' <summary>
    ''' Projects a field's _v value under the field's own name; for example, Title becomes
    ''' subobject.Title._v AS Title.
    ''' </summary>
    Private Const _SUBOBJECTFIELD As String = "subobject.{0}._v AS {0}"
    ''' <summary>
    ''' Splits on commas and trims, so " Title, Due" yields "subobject.Title._v AS
    ''' Title,subobject.Due._v AS Due". A name that isn't a plain identifier, including the empty
    ''' one left by a trailing comma, throws before any query is built.
    ''' </summary>
    Private Function MakeSubObjectFields(fields As String) As String
        Dim sources = fields.Split(","c)
        Dim f As New List(Of String)
        For Each n In sources
            Dim name = n.Trim
            If Not IsSqlIdentifier(name) Then Throw New ArgumentException($"Invalid field name '{name}'", NameOf(fields))
            f.Add(String.Format(_SUBOBJECTFIELD, name))
        Next
        Return String.Join(",", f)
    End Function
    ''' <summary>
    ''' Accepts a letter or underscore followed only by letters, digits or underscores: _due2
    ''' passes, while 2due and a.b fail. Names are pasted into SQL text unquoted, so this check is
    ''' what keeps them from changing the query's structure.
    ''' </summary>
    Private Shared Function IsSqlIdentifier(name As String) As Boolean
        If String.IsNullOrEmpty(name) Then Return False
        If Not (Char.IsLetter(name(0)) OrElse name(0) = "_"c) Then Return False
        For Each ch In name
            If Not (Char.IsLetterOrDigit(ch) OrElse ch = "_"c) Then Return False
        Next
        Return True
    End Function
    ''' <summary>
    ''' Escapes backslashes first, then single and double quotes, for values placed inside quoted
    ''' SQL literals; for example, O'Neil becomes O\'Neil. Handling backslashes first keeps the
    ''' escapes added afterwards from being doubled. Nothing is returned as Nothing.
    ''' </summary>
    Private Shared Function EscapeSqlString(value As String) As String
        If (value Is Nothing) Then Return value
        Return value.Replace("\", "\\").Replace("'", "\'").Replace("""", "\""")
    End Function
    ''' <summary>
    ''' Reads the _DAT section of the document as T by building and invoking the generic
    ''' GetPropertyValue through reflection.
    ''' </summary>
    Public Shared Function DeserializeObjectData(Of T)(doc As Document) As T
        Return CType(GetType(Document).GetMethod("GetPropertyValue").MakeGenericMethod(GetType(T)).Invoke(doc, New Object() {"_DAT"}), T)
    End Function
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Shared formatter, built on first read and reused by every instance.
    ''' </summary>
    Private Shared _ExpressionFormatter As DBItemFormatter
    Public Shared ReadOnly Property ExpressionFormatter As Syrenia.Expressions.IExpressionFormatter
        Get
            If (_ExpressionFormatter Is Nothing) Then _ExpressionFormatter = New DBItemFormatter()
            Return _ExpressionFormatter
        End Get
    End Property

    Protected Sub RaisePropertyChanged(PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub
    ''' <summary>
    ''' Per-instance tally of response status codes; created on the first read of StatusCodeCount.
    ''' </summary>
    Private _StatusCodeCounter As Dictionary(Of HttpStatusCode, Long)

    ''' <summary>
    ''' Reading a code that hasn't been seen adds it with 0. Writing needs an earlier read to have
    ''' created the dictionary, and CountRequest reads before it writes. Each set raises
    ''' PropertyChanged with the indexer's name.
    ''' </summary>
    Default Public Property StatusCodeCount(code As HttpStatusCode) As Long
        Get
            If (_StatusCodeCounter Is Nothing) Then _StatusCodeCounter = New Dictionary(Of HttpStatusCode, Long)
            If Not (_StatusCodeCounter.ContainsKey(code)) Then _StatusCodeCounter(code) = 0L
            Return _StatusCodeCounter(code)
        End Get
        Set(value As Long)
            _StatusCodeCounter(code) = value
            RaisePropertyChanged(NameOf(StatusCodeCount))
        End Set
    End Property
    ''' <summary>
    ''' Called by the access provider with a response status code; for example, two NotFound
    ''' responses leave StatusCodeCount(HttpStatusCode.NotFound) at 2.
    ''' </summary>
    Public Sub CountRequest(statuscode As HttpStatusCode) Implements IDatabaseLogger.CountRequest
        StatusCodeCount(statuscode) = StatusCodeCount(statuscode) + 1
    End Sub
    ''' <summary>
    ''' Gives the loader its own ObservableDocumentCache of T over the provider's local cache,
    ''' whereas DBDocumentLoader uses this store's shared DocumentCache.
    ''' </summary>
    Public Function GetLoader(Of T)(whereClause As IQueryGenerator, callback As DocumentLoader(Of T).OnItemLoadedAsyncDelegate) As DocumentLoader(Of T)
        Return New DocumentLoader(Of T)(_AccessProvider, whereClause, _CollectionName, callback, New ObservableDocumentCache(Of T)(_AccessProvider.LocalDocumentCache, Me))
    End Function
    Public Function GetDBItemLoader(Of T As IDBItem)(exp As RootExpression, callback As DBDocumentLoader(Of T).OnItemLoadedAsyncDelegate, factory As DBItemFactory(Of T)) As DBDocumentLoader(Of T)
        Return New DBDocumentLoader(Of T)(Me, exp, callback, factory)
    End Function
    ''' <summary>
    ''' Builds a balancer over the collection URI with no receiver or settings; GetBalancerNew takes
    ''' raw query text and a receiver that gets each result.
    ''' </summary>
    Public Function GetBalancer(Of T)(query As IQueryGenerator) As SqlQueryBalancer(Of T)
        Return New SqlQueryBalancer(Of T)(_Config.Connector, query, UriFactory.CreateDocumentCollectionUri(_Config.DatabaseName, _CollectionName), Nothing, Nothing)
    End Function
    Public Function GetBalancerNew(Of T)(query As String, receiver As SqlQueryBalancerNew(Of T).IQueryBalancerReciever, Optional settings As BalancerSettings = Nothing) As SqlQueryBalancerNew(Of T)
        Return New SqlQueryBalancerNew(Of T)(_Config.Connector, query, UriFactory.CreateDocumentCollectionUri(_Config.DatabaseName, _CollectionName), receiver, settings)
    End Function
    ''' <summary>
    ''' Polls the collection every 1.5 seconds for documents newer than the newest timestamp seen,
    ''' collects them through the balancer's receiver callbacks and broadcasts each finished,
    ''' non-empty batch. StartSession creates it once the database time is known.
    ''' </summary>
    Public Class Watcher
        Implements SqlQueryBalancerNew(Of WatcherInfo).IQueryBalancerReciever
        Private _Changes As ConcurrentBag(Of WatcherInfo)
        Private _SourceDB As CosmosDBBase
        ''' <summary>
        ''' Highest Timestamp seen so far. Each poll asks only for newer documents, so a change
        ''' isn't reported again on later polls.
        ''' </summary>
        Private _LatestTimestamp As Long = 0
        Public Class DatabaseChangedMessage
            ''' <summary>
            ''' Private, so messages are created only through Send. For example, 3 changes with one
            ''' Trashed give one deleted ID, which makes both HasNewOrUpdatedItems and
            ''' HasDeletedItems True.
            ''' </summary>
            Private Sub New(ByVal ts As Long, ByVal items As IEnumerable(Of WatcherInfo))
                Timestamp = ts
                Changes = items.ToList()
                ' Trashed and Archived count as deleted. Every other status counts as new or
                ' updated.
                DeletedItems = Changes.Where(Function(I) (I.Status = DocumentStati.Trashed) Or (I.Status = DocumentStati.Archived)).Select(Function(I) I.ID).ToList()
            End Sub
            Public Readonly DeletedItems As List(Of String)
            ''' <summary>
            ''' Holds the watcher's latest timestamp after the batch was read: the highest Timestamp
            ''' in the batch, or the earlier value if none was higher.
            ''' </summary>
            Public Readonly Timestamp As Long
            Public Readonly Changes As List(Of WatcherInfo)
            Public Shared Sub Send(ts As Long, items As IEnumerable(Of WatcherInfo), via As IMessenger)
                via.Send(Of DatabaseChangedMessage)(New DatabaseChangedMessage(ts, items))
            End Sub
            Public ReadOnly Property HasNewOrUpdatedItems As Boolean
                Get
                    Return (Changes.Count - DeletedItems.Count) > 0
                End Get
            End Property
            Public ReadOnly Property HasDeletedItems As Boolean
                Get
                    Return DeletedItems.Count > 0
                End Get
            End Property
        End Class
        Public Class WatcherInfo
            Public Timestamp As Long
            Public Status As DocumentStati
            Public ID As String
            Public DatabaseID As String
            Public DefinitionID As String
        End Class
        Private _Task As Task
        Private _ID As String = Guid.NewGuid.ToString
        ''' <summary>
        ''' Setting it to False ends the polling loop after its current delay. Setting it back to
        ''' True doesn't restart polling, because only the constructor starts the loop.
        ''' </summary>
        Public Property IsWatching As Boolean = False
        ''' <summary>
        ''' Starts from the store's CurrentDBTime, so only changes after the session's first ping
        ''' are reported; polling starts here without being awaited.
        ''' </summary>
        Public Sub New(sourceDB As CosmosDBBase)
            _SourceDB = sourceDB
            _LatestTimestamp = _SourceDB.CurrentDBTime
            _Task = StartWatching()
        End Sub
        ''' <summary>
        ''' A counter, not a flag. Each suspend (True) decrements it atomically, each resume (False)
        ''' increments it, and watching is suspended while it is below 0. Two suspends need two
        ''' resumes. A resume without a suspend moves it to 1, so the next single suspend only
        ''' brings it back to 0 and does not suspend.
        ''' </summary>
        Private _WatchingSuspended As Integer = 0
        Public Property WatchingSuspended As Boolean
            Get
                Return _WatchingSuspended < 0
            End Get
            Set(value As Boolean)
                If (value) Then
                    Interlocked.Decrement(_WatchingSuspended)
                Else
                    Interlocked.Increment(_WatchingSuspended)
                End If
            End Set
        End Property
        ''' <summary>
        ''' Each round builds the "newer than" query from the current _LatestTimestamp, resets the
        ''' batch and awaits the balancer. The balancer calls RecieveResult for each row and
        ''' RecieveUpdate with progress, and it is disposed after each round. While suspended, a
        ''' round only waits.
        ''' </summary>
        Private Async Function StartWatching() As Task
            If (IsWatching) Then Return
            IsWatching = True
            Dim snippet As New Snippets.SmartSnippet(Snippets.WatcherSnippet)
            While IsWatching
                If Not (WatchingSuspended) Then
                    Using query = _SourceDB.GetBalancerNew(Of WatcherInfo)(snippet.NewerThan(_LatestTimestamp).ToString, Me, Nothing)
                        ' Reset just before executing, so rows from the previous round don't
                        ' appear in this round's message.
                        _Changes = New ConcurrentBag(Of WatcherInfo)
                        Dim result = Await query.Execute()
                    End Using
                End If
                ' The 1.5 s pause also runs while watching is suspended.
                Await [Task].Delay(1500)
            End While
        End Function
        Public Sub RecieveUpdate(metrics As BalancerMetrics) Implements SqlQueryBalancerNew(Of WatcherInfo).IQueryBalancerReciever.RecieveUpdate
            ' Sends only when the query has finished and returned at least one item, so empty
            ' polls broadcast nothing. The message goes through Messenger.Default, not the
            ' messenger passed to the constructor; each change then goes to the store's
            ' listeners (AttachListener) as the identity of its document.
            If (metrics.Done) AndAlso (metrics.ItemCount > 0L) Then
                DatabaseChangedMessage.Send(_LatestTimestamp, _Changes, Messenger.Default)
                For Each change In _Changes
                    Dim identity As New DatabaseObjectIdentity With {.DocumentID = change.ID, .DatabaseID = change.DatabaseID,
                        .DefinitionID = change.DefinitionID, .DocumentStatus = change.Status, .Timestamp = change.Timestamp}
                    identity.SendVia(_SourceDB._Messenger)
                Next
            End If
        End Sub
        ''' <summary>
        ''' Adds the row to the current batch and moves the high-water mark forward. For example,
        ''' rows at 100 and 120 after a mark of 90 leave it at 120 for the next poll's query.
        ''' </summary>
        Public Function RecieveResult(item As WatcherInfo) As Task(Of Boolean) Implements SqlQueryBalancerNew(Of WatcherInfo).IQueryBalancerReciever.RecieveResult
            _Changes.Add(item)
            If (item.Timestamp > _LatestTimestamp) Then _LatestTimestamp = item.Timestamp
            Return [Task].FromResult(True)
        End Function
    End Class
    ''' <summary>
    ''' Loads raw documents matching an expression through a DocumentLoader that shares the store's
    ''' DocumentCache, turns each one into T with the factory and queues the caller's callback for
    ''' each item. When loading ends, it runs all queued callbacks, marks the loader Prepared and
    ''' calls the registered handlers.
    ''' </summary>
    Public Class DBDocumentLoader(Of T As IDBItem)
        Private _Loader As DocumentLoader(Of Document)
        Private _DB As CosmosDBBase
        Private _Expression As RootExpression
        Private _Factory As DBItemFactory(Of T)
        Private _OnItemLoaded As OnItemLoadedAsyncDelegate
        Public Delegate Sub LoadedHandlerDelegate(source As DBDocumentLoader(Of T))
        Public Delegate Function OnItemLoadedAsyncDelegate(item As T) As Task
        Private _Handlers As New List(Of LoadedHandlerDelegate)
        Public Sub New(db As CosmosDBBase, exp As RootExpression, callback As OnItemLoadedAsyncDelegate, factory As DBItemFactory(Of T))
            _DB = db
            _Expression = exp
            _OnItemLoaded = callback
            _Factory = factory
        End Sub
        ''' <summary>
        ''' Built on first access and wired to DoneLoading once, so repeated reads return the same
        ''' loader with a single handler.
        ''' </summary>
        Public ReadOnly Property Loader As DocumentLoader(Of Document)
            Get
                If (_Loader Is Nothing) Then
                    _Loader = New DocumentLoader(Of Document)(_DB._AccessProvider, _Expression, _DB._CollectionName, AddressOf OnDocumentLoaded, _DB.DocumentCache)
                    AddHandler _Loader.DoneLoading, AddressOf OnDoneLoading
                End If
                Return _Loader
            End Get
        End Property
        Public Sub AddLoadedHandler(l As LoadedHandlerDelegate)
            _Handlers.Add(l)
        End Sub
        Private _LoadTask As Task
        ''' <summary>
        ''' Starts loading only once and returns the same task on later calls; Reload starts a new
        ''' run instead.
        ''' </summary>
        Public Function StartLoading() As Task
            If (_LoadTask Is Nothing) Then _LoadTask = Loader.Execute(False, True)
            Return _LoadTask
        End Function
        ''' <summary>
        ''' Async Sub event handler: logs the load time, awaits the queued item callbacks, logs the
        ''' preparation time, then marks the loader Prepared and calls the handlers in the order
        ''' they were added.
        ''' </summary>
        Private Async Sub OnDoneLoading(sender As Object, arg As EventArgs)
            log.Debug($"Time to Load {Loader.AwaitedItems} Items: {Loader.TimeSinceLast(ContentLoadingStates.Loading).TotalMilliseconds}ms ", Nothing)
            If (OnLoadedExecuter.TotalCount > 0) Then Await OnLoadedExecuter.RunAll()
            log.Debug($"Time to Prepare {Loader.AwaitedItems} Items: {Loader.TimeSinceLast(ContentLoadingStates.Ready).TotalMilliseconds}ms ", Nothing)
            Loader.SetLoadState(ContentLoadingStates.Prepared)
            For Each h In _Handlers
                h(Me)
            Next
        End Sub
        ''' <summary>
        ''' The callback is invoked here, and only its task is handed to the bulk executer, which
        ''' OnDoneLoading awaits as a whole.
        ''' </summary>
        Private Async Function OnDocumentLoaded(item As Document) As Task
            Dim i = CosmosDBAccessProvider.DocInfoFromDocument(item)
            Dim dbItem = Await _Factory.CreateAsync(i)
            Await OnLoadedExecuter.AddTaskAsync(_OnItemLoaded(dbItem))
        End Function
        Private _OnLoadedExecuter As BulkTaskExecuter
        Private ReadOnly Property OnLoadedExecuter As BulkTaskExecuter
            Get
                If (_OnLoadedExecuter Is Nothing) Then _OnLoadedExecuter = New BulkTaskExecuter
                Return _OnLoadedExecuter
            End Get
        End Property
        ''' <summary>
        ''' Resets the state to Idle and runs the loader again; OnDoneLoading then repeats with the
        ''' same executer and handlers.
        ''' </summary>
        Public Async Function Reload() As Task
            Loader.SetLoadState(ContentLoadingStates.Idle)
            Await Loader.Execute(True, True)
        End Function
    End Class
    Private Const QUICKSEARCH_BACKOFF As Integer = 0
    ''' <summary>
    ''' Handles Deleted messages sent with this store's ID token; the DeleteResult is discarded.
    ''' </summary>
    Private Async Sub DeleteMessageRecieved(obj As Deleted)
        Await DeleteAsync(obj.ID.DocumentID)
    End Sub
    Public Async Function RemoveAttachmentAsync(id As String, attachment As CosmosDBAccessProvider.AttachmentBase) As Task(Of Boolean)
        Return Await _AccessProvider.DeleteAttachmentAsync(id, _CollectionName, attachment)
    End Function
    ''' <summary>
    ''' Returns True once the write completes; a failed write surfaces as an exception from the
    ''' await.
    ''' </summary>
    Public Async Function AttachAsync(id As String, attachment As CosmosDBAccessProvider.AttachmentBase) As Task(Of Boolean)
        Dim a = Await _AccessProvider.WriteAttachmentAsync(id, _CollectionName, attachment)
        log.Info($"Attachment {a.Id} written", Nothing)
        Return True
    End Function
    ''' <summary>
    ''' Changes the shared SearchOptions.DefaultSearch instance (lower-cased, trimmed term and
    ''' CountOnly mode), so later callers see these values.
    ''' </summary>
    Public Async Function QuickSearch(searchFor As String) As Task(Of QuickSearchResponse)
        SearchOptions.DefaultSearch.exp = searchFor.ToLower.Trim
        SearchOptions.DefaultSearch.SearchMode = SearchOptions.SearchModes.CountOnly
        Return Await QuickSearchAsync(SearchOptions.DefaultSearch)
    End Function
    ''' <summary>
    ''' Forces CountOnly on the options, runs the generated query and compares the hit count with
    ''' options.max. With max 50, 51 hits set TooManyResults and leave Results unset, while 50 hits
    ''' return them. Any failure is logged and returned as ThrewException with ResultCount -1, not
    ''' thrown.
    ''' </summary>
    Public Async Function QuickSearchAsync(options As SearchOptions) As Task(Of QuickSearchResponse)
        Dim response As New QuickSearchResponse

        Try

            Dim test = Newtonsoft.Json.JsonConvert.SerializeObject(options)
            options.SearchMode = SearchOptions.SearchModes.CountOnly
            Dim queryText = options.ToQueryString
            Dim ids = Await _AccessProvider.RunSQLQueryAsync(Of DatabaseObjectIdentity)(_CollectionName,
                                                                                        New StringQuery(queryText), Nothing)
            response.TooManyResults = ids.Count > options.max
            response.ResultCount = ids.Count
            If Not response.TooManyResults Then
                response.Results = ids.RawResults
            End If
        Catch ex As Exception
            log.Error(ex, "Error while Searching", Nothing)
            response.ThrewException = ex
            response.ResultCount = -1
        End Try
        Return response
    End Function
    ''' <summary>
    ''' Async Sub, so callers can't await it, and Stamp must be set by SignIn first. It retries the
    ''' session write every 0.5 s until it gets a non-empty ID, then retries the first ping until it
    ''' returns the database time. It then starts the Watcher and pings every 15 s while _Pinging
    ''' stays True.
    ''' </summary>
    Public Async Sub StartSession(sessionID As String)
        If (_Pinging) Then Exit Sub
        _Pinging = True
        Dim session As New SessionInfo(Stamp.UserID, Stamp.ClientID, sessionID)
        Dim sessionDocID As String = ""
        Do While sessionDocID = ""
            Try
                sessionDocID = Await _AccessProvider.WriteSession(_CollectionName, session)
            Catch ex As Exception
                log.Error(ex, "Could Not Create Session, retrying", Nothing)
            End Try
            ' The delay also runs after a successful write, so the first ping starts at least 0.5
            ' s after the session document is written.
            Await Task.Delay(500)
        Loop
        Do
            Try
                _CurrentDBTime = Await _AccessProvider.PingSession(_CollectionName, sessionID)
                Exit Do
            Catch ex As Exception
                log.Warn(ex, "Exception while pinging session, retrying", Nothing)
            End Try
            Await Task.Delay(500)
        Loop
        ' Raised after the first successful ping and before the Watcher is created, since the
        ' Watcher reads CurrentDBTime as its starting point.
        RaisePropertyChanged(NameOf(CurrentDBTime))
        DatabaseWatcher = New Watcher(Me)
        Do While _Pinging
            Try
                _CurrentDBTime = Await _AccessProvider.PingSession(_CollectionName, sessionID)
                RaisePropertyChanged(NameOf(CurrentDBTime))
            Catch ex As Exception
                log.Warn(ex, "Exception while pinging session", Nothing)
            End Try
            Await Task.Delay(TimeSpan.FromSeconds(15))
        Loop
    End Sub
    ''' <summary>
    ''' Set by StartSession; stays Nothing until the first ping succeeds.
    ''' </summary>
    Public DatabaseWatcher As Watcher
    Private _LatestTimestamp As Long = 0

    ''' <summary>
    ''' Casts to IDBItem inside the Try, so a non-IDBItem argument returns False, just as any save
    ''' failure does.
    ''' </summary>
    Public Async Function TrySaveCurrentAsync(itemToSave As Object) As Task(Of Boolean)
        Try
            Dim result = Await SaveAsync(CType(itemToSave, IDBItem))
            Return result.Success
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Async Function SaveAsync(itemToSave As IDBItem,
                          Optional status As DocumentStati = DocumentStati.Current) As Task(Of SaveResult)
        Try
            Dim meta = New MetaInformation(itemToSave, Stamp) With {.DocumentStatus = status}
            Dim doc = itemToSave.ToDoc
            Dim newdoc = New JObject
            newdoc.Add("_INF", JToken.FromObject(meta))
            newdoc.Add("_DAT", CType(doc.Data, JToken))
            Dim fdb = Await _AccessProvider.UpsertDocumentNew(_CollectionName, meta.PartitionKey, newdoc)
            Return New SaveResult With {.DatabaseID = fdb.DatabaseID, .Success = True, .Timestamp = fdb.Timestamp}
        Catch ex As Exception
            Return New SaveResult With {.LastException = ex}
        End Try
    End Function
    ''' <summary>
    ''' Without a DatabaseID, it looks up current IDs with the escaped DocumentID and uses the first
    ''' match, then reads through DocumentCache keyed by database and document ID. No match or an
    ''' unloaded entry throws DocumentNotFoundException, which the catch wraps, like any other
    ''' error, in an Exception naming the identity.
    ''' </summary>
    Public Async Function LoadAsync(id As DatabaseObjectIdentity) As Task(Of DocumentInfo)
        Try
            If (id.DatabaseID = "") Then
                Dim ids = Await LoadIdsWhereAsync($"c._INF.DocumentID = '{EscapeSqlString(id.DocumentID)}'")
                If (ids.Count > 0) Then
                    id = ids.First
                Else
                    Throw New DocumentNotFoundException(id.ToString)
                End If
            End If
            Dim cacheEntry = Await DocumentCache.GetValueAsync(ObservableDocumentCache(Of Document).UniqueID.From(id.DatabaseID, id.DocumentID))
            If (cacheEntry.IsLoaded) Then
                Return CosmosDBAccessProvider.DocInfoFromDocument(cacheEntry.GetValue)
            Else
                Throw New DocumentNotFoundException(id.ToString)
            End If

        Catch ex As Exception
            Throw New Exception("Error while loading Document " & id.ToString, ex)
        End Try

    End Function
    ''' <summary>
    ''' Loading errors arrive already wrapped by LoadAsync; only factory errors get the factory
    ''' message here.
    ''' </summary>
    Public Async Function LoadAsync(Of TItem As IDBItem)(id As DatabaseObjectIdentity, fac As DBItemFactory(Of TItem)) As Task(Of TItem)
        Dim oinfo = Await LoadAsync(id)
        Try
            Return Await fac.CreateAsync(oinfo)
        Catch ex As Exception
            Throw New Exception("Error while creating Document by Factory", ex)
        End Try
    End Function
    ''' <summary>
    ''' Appends the caller's where text to the CurrentDatabaseIDs snippet unchanged, so callers
    ''' escape values themselves, as LoadAsync does with EscapeSqlString.
    ''' </summary>
    Public Async Function LoadIdsWhereAsync(where As String) As Task(Of IEnumerable(Of DatabaseObjectIdentity))
        Dim query = Snippets.CurrentDatabaseIDs.Where(where).ToString
        Return Await _AccessProvider.RawFeed(Of DatabaseObjectIdentity)(_CollectionName, query)
    End Function
    ''' <summary>
    ''' Same as LoadAllWhereAsync but without the .Current step on the snippet.
    ''' </summary>
    Public Async Function LoadAnyWhereAsync(whereClause As String) As Task(Of IEnumerable(Of DocumentInfo))
        Dim query = Snippets.GetSpecificDocument.Where(whereClause).ToString
        Dim docs = Await _AccessProvider.RawFeed(Of Document)(_CollectionName, query)
        ' The projection is deferred, so DocInfoFromDocument runs again each time the result is
        ' enumerated.
        Return docs.Select(Function(Doc) CosmosDBAccessProvider.DocInfoFromDocument(Doc))
    End Function
    Public Async Function LoadAllWhereAsync(whereClause As String) As Task(Of IEnumerable(Of DocumentInfo))
        Dim query = Snippets.GetSpecificDocument.Current.Where(whereClause).ToString
        Dim docs = Await _AccessProvider.RawFeed(Of Document)(_CollectionName, query)
        Return docs.Select(Function(Doc) CosmosDBAccessProvider.DocInfoFromDocument(Doc))
    End Function
    ''' <summary>
    ''' Uses a TOP 1 query and returns Nothing when nothing matches.
    ''' </summary>
    Public Async Function LoadWhereAsync(whereClause As String) As Task(Of DocumentInfo)
        Dim query = Snippets.GetSpecificDocument.Current.Top(1).Where(whereClause).ToString
        Dim docs = Await _AccessProvider.RawFeed(Of Document)(_CollectionName, query)
        If (docs.Count > 0) Then Return CosmosDBAccessProvider.DocInfoFromDocument(docs.First)
        Return Nothing
    End Function
    ''' <summary>
    ''' Factory failures are logged and the item skipped, so the list can be shorter than the match
    ''' count: 5 matches with one failing give 4 items.
    ''' </summary>
    Public Async Function LoadAllWhereAsync(Of TItem As IDBItem)(whereClause As String, fac As DBItemFactory(Of TItem)) As Task(Of IEnumerable(Of TItem))
        Dim r As New List(Of TItem)
        Dim oinfos = Await LoadAllWhereAsync(whereClause)
        If Not (oinfos Is Nothing) Then
            For Each oi In oinfos
                Try
                    r.Add(Await fac.CreateAsync(oi))
                Catch ex As Exception
                    log.Error(ex, "Error while creating Document by Factory", Nothing)
                End Try
            Next
        End If
        Return r
    End Function
    ''' <summary>
    ''' With no match, the factory receives Nothing; any exception it throws is wrapped.
    ''' </summary>
    Public Async Function LoadWhereAsync(Of TItem As IDBItem)(whereClause As String, fac As DBItemFactory(Of TItem)) As Task(Of TItem)
        Dim oinfo = Await LoadWhereAsync(whereClause)
        Try
            Return Await fac.CreateAsync(oinfo)
        Catch ex As Exception
            Throw New Exception("Error while creating Document by Factory", ex)
        End Try
    End Function

    ''' <summary>
    ''' The framework user definition's text field flagged IsUserEmail names the _DAT field whose _v
    ''' must equal the user's escaped email among documents of that definition. Returns Nothing with
    ''' a warning when there's no such definition or field, or on error. When nothing matches,
    ''' LoadWhereAsync returns Nothing without a warning.
    ''' </summary>
    Public Async Function LoadUserItem(user As FrameworkUser, definition As DefinitionCollection) As Task(Of DocumentInfo)
        Try
            If (definition.FrameworkUserDefinition IsNot Nothing) Then
                Dim loginField = definition.FrameworkUserDefinition.TryFindDefinition(Of DefinitionText)(Function(f) f.TextFlags.HasFlag(TextFieldFlags.IsUserEmail))
                If (loginField IsNot Nothing) Then
                    Dim whereClause = $"(c._INF.DefinitionID = ""{definition.FrameworkUserDefinition.ID}"") AND (c._DAT.{loginField.ID}._v = ""{EscapeSqlString(user.UserEmail)}"") "
                    Return Await LoadWhereAsync(whereClause)
                End If
            End If
        Catch ex As Exception
            log.Warn(ex, "UserItem could not be resolved", Nothing)
            Return Nothing
        End Try
        log.Warn("UserItem could not be resolved", Nothing)
        Return Nothing
    End Function

    ''' <summary>
    ''' Runs the query text as given and joins each JSON result into one array. Two results A and B
    ''' give four lines: "[", "   A,", "B " and "]". No results give "[]".
    ''' </summary>
    Public Async Function QueryJsonString(query As String) As Task(Of String)
        Dim jsons = Await _AccessProvider.RawDocumentFeed(Of String)(_CollectionName, AddressOf JsonStitcher, query)
        If (jsons.Count = 0) Then Return "[]"
        Return String.Format("[" & Environment.NewLine & "   {0} " & Environment.NewLine & "]", String.Join("," & Environment.NewLine, jsons.Select(Function(J) J.Result)))
    End Function
    Public Async Function GetJsonByDbId(dbID As String, docID As String) As Task(Of String)
        Dim json = Await _AccessProvider.GetItemAsync(dbID, _CollectionName, docID)
        Return json.ToString
    End Function

    Public Async Function GetJson(documentID As String) As Task(Of String)
        Dim resp = Await _AccessProvider.GetDocumentNew(_CollectionName, documentID, "*", "*")
        Return resp.Response.ToString
    End Function

    ''' <summary>
    ''' The second dot-separated part of path is the sub-object array name, so "x.tasks" gives
    ''' tasks, and a path without a dot throws IndexOutOfRangeException. With "*", fields returns
    ''' the document ID and the whole sub-object; otherwise it is a comma list, each field projected
    ''' as its _v value.
    ''' </summary>
    Public Async Function FindSubObject(definitionID As String, path As String, id As String, Optional fields As String = "*") As Task(Of List(Of JObject))
        Dim collection = path.Split("."c)(1)
        If Not IsSqlIdentifier(collection) Then Throw New ArgumentException($"Invalid collection name '{collection}'", NameOf(path))
        Dim query As String = ""
        If (fields = "*") Then
            query = String.Format(_SUBOBJECTQUERY, collection, EscapeSqlString(definitionID), EscapeSqlString(id))
        Else
            Dim makefields = MakeSubObjectFields(fields)
            query = String.Format(_SUBOBJECTQUERYWITHFIELDS, collection, EscapeSqlString(definitionID), EscapeSqlString(id), makefields)
        End If

        Dim result = Await _AccessProvider.RawFeed(Of JObject)(_CollectionName, query)
        Return result
    End Function
    ''' <summary>
    ''' Failures are caught and returned in the result with Success False, not thrown.
    ''' </summary>
    Public Async Function DeleteAsync(id As String) As Task(Of DeleteResult)
        Dim result As New DeleteResult
        Try
            Dim deleteQuery = Await _AccessProvider.DeleteDocument(_CollectionName, id)
            result.Success = True
        Catch ex As Exception
            result.Success = False
            result.LastException = ex
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Overwrites exp.Prefix with a SELECT of the expression's own select part, which changes the
    ''' expression for any later use. Each returned JValue's raw Value is cast to T.
    ''' </summary>
    Public Async Function GetValueExpressionResults(Of T)(exp As RootExpression, Optional valuePath As String = "v") As Task(Of IEnumerable(Of T))
        exp.Prefix = $"SELECT {exp.SelectExpression} WHERE "
        Dim result As List(Of JValue) = Await _AccessProvider.ListValues(Of JValue)(exp, _CollectionName, True)
        Return result.Select(Function(ResultObject) CType(ResultObject.Value, T))
    End Function
    ''' <summary>
    ''' Rows come back directly as strings when the select uses VALUE; otherwise each JObject row is
    ''' returned as its JSON text. The check runs on the rebuilt prefix, in any letter case, and
    ''' only matches VALUE with spaces on both sides.
    ''' </summary>
    Public Async Function GetExpressionResults(exp As RootExpression) As Task(Of List(Of String))
        exp.Prefix = $"SELECT {exp.SelectExpression} WHERE "
        If (exp.Prefix.ToUpper.Contains(" VALUE ")) Then
            Return Await _AccessProvider.ListValues(Of String)(exp, _CollectionName, True)
        Else
            Dim result As List(Of JObject) = Await _AccessProvider.ListValues(Of JObject)(exp, _CollectionName, True)
            Dim strings As New List(Of String)
            For Each J In result
                strings.Add(J.ToString)
            Next
            Return strings
        End If
    End Function
    ''' <summary>
    ''' Streaming form: each row goes to the callback as a string under the same VALUE rule, and the
    ''' task returns the provider's Long result.
    ''' </summary>
    Public Function GetExpressionResults(exp As RootExpression, callback As Action(Of String)) As Task(Of Long)
        exp.Prefix = $"SELECT {exp.SelectExpression} WHERE "
        If (exp.Prefix.ToUpper.Contains(" VALUE ")) Then
            Return _AccessProvider.ExecuteSQLQueryAsync(Of String)(_CollectionName, exp,
                                                                   Function(s As String) callback.WrapInTask(s), Nothing, Nothing)
        Else
            Return _AccessProvider.ExecuteSQLQueryAsync(Of JObject)(_CollectionName, exp,
                                                                   Function(s As JObject) callback.WrapInTask(s.ToString), Nothing, Nothing)
        End If


    End Function

    Public ReadOnly Property CacheStatus As CacheStatus
        Get
            Return _AccessProvider.LocalDocumentCache.Status
        End Get
    End Property
    Private _DocumentCache As ObservableDocumentCache(Of Document)
    ''' <summary>
    ''' Shared by LoadAsync and every DBDocumentLoader of this store; built over the provider's
    ''' local cache on first use.
    ''' </summary>
    Protected Friend ReadOnly Property DocumentCache As ObservableDocumentCache(Of Document)
        Get
            If (_DocumentCache Is Nothing) Then _DocumentCache = New ObservableDocumentCache(Of Document)(_AccessProvider.LocalDocumentCache, Me)
            Return _DocumentCache
        End Get
    End Property
    Private _ValueCollectorService As ValueCollectorService
    Public ReadOnly Property ValueCollectorService As ValueCollectorService
        Get
            If (_ValueCollectorService Is Nothing) Then _ValueCollectorService = New ValueCollectorService(_AccessProvider, _CollectionName)
            Return _ValueCollectorService
        End Get
    End Property
End Class
