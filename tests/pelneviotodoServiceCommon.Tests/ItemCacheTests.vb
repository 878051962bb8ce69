Imports System.Collections.Specialized
Imports System.Net.Http
Imports GalaSoft.MvvmLight.Messaging
Imports GalaSoft.MvvmLight.Threading
Imports Newtonsoft.Json.Linq
Imports Nito.AsyncEx
Imports pelnevio.Common.DBAccess
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.Utilities.DBItemMessages
Imports pelnevio.Common.Utilities.Json
Imports pelnevio.todoService.DBAccess
Imports pelnevio.todoService.Syrenia.Expressions

''' <summary>
''' The item cache over the customer store, on the Cosmos DB stand-in (stubs/cosmosdb, started by
''' .ci/run; COSMOSDB_ENDPOINT and COSMOSDB_KEY point at it).
''' </summary>
Public Class ItemCacheTests

    ''' <summary>
    ''' Environment variables win. The values after them are used only when the variables are unset.
    ''' </summary>
    Private Shared ReadOnly Endpoint As String = If(Environment.GetEnvironmentVariable("COSMOSDB_ENDPOINT"), "https://127.0.0.1:8081/")
    Private Shared ReadOnly Key As String = If(Environment.GetEnvironmentVariable("COSMOSDB_KEY"), "c3RhbmQtaW4tY29zbW9zLWRiLW1hc3Rlci1rZXktZm9yLXRlc3Rz")

    ''' <summary>
    ''' Caches the records of one definition.
    ''' </summary>
    Private Class RecordCache
        Inherits DBItemCacheBase(Of RawJSONDocument)
        ''' <summary>
        ''' The one definition whose records this cache accepts.
        ''' </summary>
        Private ReadOnly _Definition As String
        Public Sub New(db As CustomerDB, definition As String)
            ' RawJSONDocument.Factory.Default is passed to the base to make the cached items.
            MyBase.New(db, RawJSONDocument.Factory.Default)
            _Definition = definition
        End Sub
        Protected Overrides Function _AssertDefinition(def As String) As Boolean
            ' Only an exact, case-sensitive match of the definition ID passes.
            Return def = _Definition
        End Function
    End Class

    Private Class RecordView
        Inherits ViewModel.ViewModelBase
        ''' <summary>
        ''' The cached record this view shows.
        ''' </summary>
        Public ReadOnly Record As RawJSONDocument
        Public Sub New(record As RawJSONDocument)
            MyBase.New(Nothing)
            Me.Record = record
            ' _ID holds the document ID, so the test can find the later view through v.ID.
            _ID = record.CurrentID.DocumentID
        End Sub
        Public Overrides Function MatchID(id As Object) As Boolean
            ' CType expects a DatabaseObjectIdentity and throws for any other type.
            Return CType(id, DatabaseObjectIdentity).DocumentID = Me.ID
        End Function
        Public Overrides Sub _GetConfirmation(subject As Object, callback As IConfirmer.ConfirmationCallback)
        End Sub
    End Class

    ''' <summary>
    ''' The identity and the meta information carry the same document and definition IDs, and the
    ''' record's only field is title in the "_v" shape.
    ''' </summary>
    Private Shared Function Record(documentID As String, definition As String, title As String) As RawJSONDocument
        Dim r As New RawJSONDocument()
        r.SetDoc(New DocumentInfo(New DatabaseObjectIdentity With {.DocumentID = documentID, .DefinitionID = definition},
                                  New JObject(New JProperty("title", New JObject(New JProperty("_v", title))))) With {
                 .Info = New MetaInformationBase With {.DocumentID = documentID, .DefinitionID = definition, .Classes = New List(Of String)}})
        Return r
    End Function

    <Fact>
    Public Sub CollectionLoadsForAnExpressionAndTakesInALaterRecord()
        ' The loaders notify through the UI dispatcher: one thread with its own context stands in
        ' for the UI thread.
        AsyncContext.Run(AddressOf CollectionOnUIThread)
    End Sub

    Private Async Function CollectionOnUIThread() As Task
        ' Reset followed by Initialize makes the dispatcher use this thread's context.
        DispatcherHelper.Reset()
        DispatcherHelper.Initialize()
        ' With endpoint discovery off, the client stays on the given endpoint.
        CosmosDBFactoryBase.ConnectionSetting.EnableEndpointDiscovery = False
        Dim connector As New CosmosDBMaster(Endpoint, Key) With {
            .HttpHandler = New HttpClientHandler() With {.ServerCertificateCustomValidationCallback = Function(m, c, ch, e) True}}
        ' A new database per run, so earlier runs' records never show up.
        Dim database = "todo.common-" & Guid.NewGuid().ToString("N")
        Await (Await connector.ServeClientAsync()).CreateDatabaseIfNotExistsAsync(New Microsoft.Azure.Documents.Database With {.Id = database})
        Dim messenger As New Messenger()
        Dim db As New CustomerDB(New CustomerDB.Config With {.Connector = connector, .DatabaseName = database, .CollectionName = "todo-data"}, NoCache.Singleton, messenger)
        Assert.True(Await db.CreateNewAsync())
        ' Signs in with a random user name.
        CosmosDBBase.SignIn("test-accesspoint", "user-" & Guid.NewGuid().ToString("N"), "test-client")

        ' A unique definition ID, so the expression matches only this run's records.
        Dim definition = "test.Cache." & Guid.NewGuid().ToString("N")
        Dim cache As New RecordCache(db, definition)
        For Each title In {"first", "second"}
            ' The test treats a returned string that starts with "#" as a failed save.
            Assert.False((Await cache.Save(Record(Guid.NewGuid().ToString(), definition, title))).StartsWith("#"))
        Next
        ' A record of another definition in the same store, which the collection must not include.
        Await cache.Save(Record(Guid.NewGuid().ToString(), definition & ".other", "elsewhere"))

        Dim loaded = False
        ' The factory makes one view per record, and the callback only sets loaded. The handler
        ' added next therefore counts only Reset events raised after GetCollection returns.
        Dim collection = cache.GetCollection(Of RecordView)(RootExpression.FromDefinitions(definition),
                                                            Function(r) Task.FromResult(Of IEnumerable(Of RecordView))({New RecordView(r)}),
                                                            True, False, Sub(l) loaded = True)
        Dim resets = 0
        AddHandler collection.Objects.CollectionChanged, Sub(s, e) If e.Action = NotifyCollectionChangedAction.Reset Then resets += 1
        Assert.True(Await WaitUntil(Function() loaded))
        ' Sorted before comparing, because the load order is not fixed.
        Assert.Equal({"first", "second"}, collection.Objects.Select(Function(v) v.Record.Value(Of String)("title")).OrderBy(Function(t) t))
        ' The loaded views were posted at once.
        Assert.Equal(1, resets)
        ' The same expression gives the cached collection.
        Assert.Same(collection, cache.GetCollection(Of RecordView)(RootExpression.FromDefinitions(definition), Nothing, True, False, Sub(l) Return))

        ' A record saved later by another client is taken in when the store's watcher reports it.
        ' The session's ping runs for good, so it starts outside this context, which waits for it.
        Await Task.Run(Sub() db.StartSession(Guid.NewGuid().ToString()))
        ' The watcher is set some time after StartSession returns, so the test waits for it.
        Assert.True(Await WaitUntil(Function() db.DatabaseWatcher IsNot Nothing))
        ' A second connection to the same database and collection, with its own Messenger. The new
        ' record can reach the first client's collection only through its watcher.
        Dim elsewhere As New CustomerDB(New CustomerDB.Config With {.Connector = connector, .DatabaseName = database, .CollectionName = "todo-data"}, NoCache.Singleton, New Messenger())
        Dim laterID = Guid.NewGuid().ToString()
        Assert.True((Await elsewhere.SaveAsync(Record(laterID, definition, "third"))).Success)
        Assert.True(Await WaitUntil(Function() collection.Objects.Count = 3))
        ' Watching is turned off once the record has arrived. The remaining checks read state
        ' already taken in.
        db.DatabaseWatcher.IsWatching = False
        Assert.Equal("third", collection.Objects.Single(Function(v) v.ID = laterID).Record.Value(Of String)("title"))
        ' The cache is keyed by document ID.
        Assert.True(cache.ItemCache.ContainsKey(laterID))
    End Function

    ''' <summary>
    ''' Polls every 100 ms until the condition holds or the deadline passes, 20 seconds by default.
    ''' It then evaluates the condition once more and returns that last result. After each delay the
    ''' check resumes on the caller's context, here the single thread.
    ''' </summary>
    Private Shared Async Function WaitUntil(condition As Func(Of Boolean), Optional seconds As Integer = 20) As Task(Of Boolean)
        Dim deadline = Date.Now.AddSeconds(seconds)
        While Not condition() AndAlso Date.Now < deadline
            Await Task.Delay(100)
        End While
        Return condition()
    End Function

End Class
