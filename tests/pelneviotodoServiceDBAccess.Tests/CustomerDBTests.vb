Imports GalaSoft.MvvmLight.Messaging
Imports GalaSoft.MvvmLight.Threading
Imports Microsoft.Azure.Documents
Imports Newtonsoft.Json.Linq
Imports Nito.AsyncEx
Imports pelnevio.Common.DBAccess
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.Utilities.Json
Imports pelnevio.todoService.DBAccess
Imports pelnevio.todoService.DBAccess.Expressions
Imports pelnevio.todoService.Syrenia
Imports pelnevio.todoService.Syrenia.Expressions

''' <summary>
''' All classes in the "store" collection share one fixture, so they use one database and one
''' signed-in user. Each test keeps its records apart by using fresh document IDs or a fresh
''' definition ID.
''' </summary>
<Collection("store")>
Public Class CustomerDBTests
    Private ReadOnly F As StoreFixture
    Private ReadOnly DB As CustomerDB

    ''' <summary>
    ''' xUnit injects the shared StoreFixture, and DB is simply the fixture's customer store.
    ''' </summary>
    Public Sub New(fixture As StoreFixture)
        F = fixture
        DB = fixture.Customers
    End Sub

    <Fact>
    Public Sub SaveBeforeSignInIsRefused()
        ' The fixture tried this save before signing in. The result must be unsuccessful and keep
        ' a BackendException as LastException.
        Assert.False(F.SaveBeforeSignIn.Success)
        Assert.IsType(Of BackendException)(F.SaveBeforeSignIn.LastException)
    End Sub

    <Fact>
    Public Async Function SavedTwice_LoadsTheCurrentVersionByIdentity() As Task
        Dim id = StoreFixture.NewID()
        Dim first = Await F.SaveAsync(id, StoreFixture.Fields("title", "first"))
        Dim second = Await F.SaveAsync(id, StoreFixture.Fields("title", "second"))

        ' Loading by DocumentID must return the second save's version and data, not the first.
        Dim loaded = Await DB.LoadAsync(New DatabaseObjectIdentity With {.DocumentID = id, .DatabaseID = ""})
        Assert.Equal(second.DatabaseID, loaded.DatabaseID)
        ' Fields store their value under "_v", so the title text sits at Data("title")("_v").
        Assert.Equal("second", loaded.Data("title")("_v").ToString())
        ' The stamp carries the user ID the fixture signed in with.
        Assert.Equal(F.UserID, DirectCast(loaded.Info, MetaInformation).Stamp.UserID)
        ' The first version is outdated, so only one current identity remains.
        Dim ids = Await DB.LoadIdsWhereAsync($"c._INF.DocumentID = '{id}'")
        Assert.Equal(second.DatabaseID, Assert.Single(ids).DatabaseID)
        ' The first version can still be loaded by its own DatabaseID, and its status is now
        ' Outdated.
        Dim older = Await DB.LoadAsync(New DatabaseObjectIdentity With {.DocumentID = id, .DatabaseID = first.DatabaseID})
        Assert.Equal(DocumentStati.Outdated, older.Info.DocumentStatus)
    End Function

    <Fact>
    Public Async Function ADraftLeavesTheCurrentVersionCurrent() As Task
        Dim id = StoreFixture.NewID()
        Dim current = Await F.SaveAsync(id, StoreFixture.Fields("title", "saved"))
        ' This save passes DocumentStati.Draft directly instead of using the fixture helper, so
        ' its success is asserted here, with the exception text as the failure message.
        Dim draft = Await DB.SaveAsync(StoreFixture.Record(id, StoreFixture.Fields("title", "draft")), DocumentStati.Draft)
        Assert.True(draft.Success, draft.LastException?.ToString())

        ' The JSON stored for the ID still holds the saved title, and the only current identity is
        ' still the first save's.
        Assert.Contains("""saved""", Await DB.GetJson(id))
        Assert.Equal(current.DatabaseID, Assert.Single(Await DB.LoadIdsWhereAsync($"c._INF.DocumentID = '{id}'")).DatabaseID)
    End Function

    <Fact>
    Public Async Function WhereAndExpressionQueries() As Task
        Dim definition = "test.Where." & StoreFixture.NewID()
        Dim roof = StoreFixture.NewID()
        Await F.SaveAsync(roof, StoreFixture.Fields("title", "Fix roof", "owners", {"u1"}), definition)
        Await F.SaveAsync(StoreFixture.NewID(), StoreFixture.Fields("title", "Fix door", "owners", {"u2"}), definition)
        Await F.SaveAsync(StoreFixture.NewID(), StoreFixture.Fields("title", "Paint wall", "owners", {"u1"}), definition)

        ' Filters by this test's definition and by the title's "_v" starting with "Fix", so two of
        ' the three records match. Sorting the titles removes any dependence on the order the
        ' store returns them in.
        Dim found = Await DB.LoadAllWhereAsync(Of RawJSONDocument)($"c._INF.DefinitionID = '{definition}' AND STARTSWITH(c._DAT.title._v, 'Fix')", RawJSONDocument.Factory.Default)
        Assert.Equal({"Fix door", "Fix roof"}, found.Select(Function(r) r.Value(Of String)("title")).OrderBy(Function(s) s))

        ' A Syrenia expression becomes SQL through the formatter the store sets as default.
        Dim exp As New RootExpression With {.SelectExpression = "VALUE c._DAT.title._v FROM c"}
        Dim all As New Conjunction()
        all.Items.Add(New MatchDefinition With {.TextValue = definition})
        all.Items.Add(New StartsWith With {.Path = "title", .TextValue = "Fix"})
        all.Items.Add(New IsOwned With {.Path = "owners"})
        exp.Expression = all
        ' OwnerID is static and is set before the query runs. IsOwned on "owners" then keeps only
        ' records whose owners include "u1", which drops "Fix door" and leaves "Fix roof".
        DBItemFormatter.OwnerID = "u1"
        Assert.Equal({"Fix roof"}, Await DB.GetValueExpressionResults(Of String)(exp))
    End Function

    <Fact>
    Public Async Function IsLikeAndIsValidQueries() As Task
        Dim definition = "test.Like." & StoreFixture.NewID()
        Await F.SaveAsync(StoreFixture.NewID(), StoreFixture.Fields("title", "Fix door", "due", "2026-05-01"), definition)
        Await F.SaveAsync(StoreFixture.NewID(), StoreFixture.Fields("title", "Fix roof"), definition)
        Await F.SaveAsync(StoreFixture.NewID(), StoreFixture.Fields("title", "Paint door", "due", "2026-05-02"), definition)

        ' The three conditions are the definition, a title matching the pattern ^Fix\s, and a
        ' valid due field. "Fix roof" has no due field and "Paint door" fails the pattern, so only
        ' "Fix door" remains.
        Dim filter As New Conjunction With {.Items = New List(Of ExpressionBase) From {
            New MatchDefinition With {.TextValue = definition},
            New IsLike With {.Path = "title", .TextValue = "^Fix\s"},
            New IsValid With {.Path = "due"}}}
        Dim exp As New RootExpression With {.SelectExpression = "VALUE c._DAT.title._v FROM c", .Expression = filter}
        Assert.Equal({"Fix door"}, Await DB.GetValueExpressionResults(Of String)(exp))
    End Function

    <Fact>
    Public Async Function DeleteMarksEveryVersionDeleted() As Task
        Dim id = StoreFixture.NewID()
        Await F.SaveAsync(id, StoreFixture.Fields("title", "v1"))
        Await F.SaveAsync(id, StoreFixture.Fields("title", "v2"))

        ' Deleting by document ID alone must reach both saved versions.
        Dim result = Await DB.DeleteAsync(id)

        Assert.True(result.Success)
        ' No current identity remains, yet LoadAnyWhereAsync still finds both versions, each with
        ' status Trashed.
        Assert.Empty(Await DB.LoadIdsWhereAsync($"c._INF.DocumentID = '{id}'"))
        Dim versions = Await DB.LoadAnyWhereAsync($"c._INF.DocumentID = '{id}'")
        Assert.Equal(2, versions.Count)
        Assert.All(versions, Sub(v) Assert.Equal(DocumentStati.Trashed, v.Info.DocumentStatus))
    End Function

    <Fact>
    Public Async Function DistinctValuesForAutocomplete() As Task
        Dim definition = "test.Values." & StoreFixture.NewID()
        Dim tags = {"red", "blue", "red"}
        For Each t In tags
            ' Each record stores labels as an array of objects whose name keeps its value under
            ' "_v". The comma-separated path "labels,name" reaches into that array.
            Await F.SaveAsync(StoreFixture.NewID(), New JObject(New JProperty("labels", New JArray(New JObject(New JProperty("name", New JObject(New JProperty("_v", t))))))), definition)
        Next
        ' A second definition, derived from the first, keeps the city records out of the label
        ' query.
        Dim places = definition & "Places"
        Await F.SaveAsync(StoreFixture.NewID(), StoreFixture.Fields("city", "Bonn"), places)
        Await F.SaveAsync(StoreFixture.NewID(), StoreFixture.Fields("city", "Bonn"), places)

        ' Duplicates collapse: "red", saved twice, appears once, and the two "Bonn" records give a
        ' single value.
        Assert.Equal({"blue", "red"}, (Await DB.ValueCollectorService.GetValues(Of String)(definition, "labels,name")).OrderBy(Function(s) s))
        Assert.Equal({"Bonn"}, Await DB.ValueCollectorService.GetValues(Of String)(places, "city"))
    End Function

    <Fact>
    Public Sub LoadersReportProgressAndEndInSuccess()
        ' The loaders notify through the UI dispatcher: one thread with its own context stands in
        ' for the UI thread.
        AsyncContext.Run(AddressOf LoadersOnUIThread)
    End Sub

    ''' <summary>
    ''' Reset followed by Initialize binds the dispatcher helper to the current thread, which inside
    ''' AsyncContext.Run is the single thread standing in for the UI thread.
    ''' </summary>
    Private Async Function LoadersOnUIThread() As Task
        DispatcherHelper.Reset()
        DispatcherHelper.Initialize()
        Dim definition = "test.Load." & StoreFixture.NewID()
        For i = 1 To 3
            Await F.SaveAsync(StoreFixture.NewID(), StoreFixture.Fields("n", i), definition)
        Next

        Dim received As New Concurrent.ConcurrentBag(Of Document)
        ' The string query selects the three records of this definition, and the callback collects
        ' every document delivered.
        Dim loader = DB.GetLoader(Of Document)(New StringQuery($"c._INF.DefinitionID = '{definition}'"),
                                               Function(d)
                                                   received.Add(d)
                                                   Return Task.CompletedTask
                                               End Function)
        Dim done = False
        AddHandler loader.DoneLoading, Sub(s, e) done = True
        Assert.True(loader.IsIndeterminate)
        Await loader.Execute(, True)
        Assert.True(done)
        Assert.Equal(ContentLoadingStates.Ready, loader.LoadState)
        Assert.Equal(3L, loader.AwaitedItems)
        Assert.Equal(3L, loader.RecievedItems)
        Assert.False(loader.IsIndeterminate)
        Assert.Equal(3, received.Count)

        ' The item loader takes a Syrenia expression and ends prepared.
        Dim items As New Concurrent.ConcurrentBag(Of RawJSONDocument)
        ' FromDefinitions builds the expression for the definition. After StartLoading the test
        ' polls, because the loaded handler sets prepared later.
        Dim itemLoader = DB.GetDBItemLoader(Of RawJSONDocument)(RootExpression.FromDefinitions(definition),
                                                                 Function(r)
                                                                     items.Add(r)
                                                                     Return Task.CompletedTask
                                                                 End Function, RawJSONDocument.Factory.Default)
        Dim prepared = False
        itemLoader.AddLoadedHandler(Sub(l) prepared = True)
        Await itemLoader.StartLoading()
        ' WaitUntil checks the condition every 100 ms for up to 20 seconds and returns its final
        ' value.
        Assert.True(Await StoreFixture.WaitUntil(Function() prepared))
        Assert.Equal(ContentLoadingStates.Prepared, itemLoader.Loader.LoadState)
        Assert.Equal({1L, 2L, 3L}, items.Select(Function(r) r.Value(Of Long)("n")).OrderBy(Function(n) n))
    End Function

    <Fact>
    Public Async Function WatcherReportsAChangeMadeAfterItStarted() As Task
        Dim recipient As New Object()
        Dim changes As New Concurrent.ConcurrentBag(Of CosmosDBBase.Watcher.WatcherInfo)
        ' The handler is registered on the default messenger under a private recipient object, so
        ' the Finally block can unregister exactly this handler.
        Messenger.Default.Register(Of CosmosDBBase.Watcher.DatabaseChangedMessage)(recipient, Sub(m)
                                                                                                   For Each c In m.Changes
                                                                                                       changes.Add(c)
                                                                                                   Next
                                                                                               End Sub)
        Try
            ' The watcher appears asynchronously after StartSession. The test waits for
            ' DatabaseWatcher to be set before saving, so that the change comes after the watch
            ' has started.
            DB.StartSession(StoreFixture.NewID())
            Assert.True(Await StoreFixture.WaitUntil(Function() DB.DatabaseWatcher IsNot Nothing))
            Dim id = StoreFixture.NewID()
            Await F.SaveAsync(id, StoreFixture.Fields("title", "watched"))
            ' Changes arrive through the messenger on their own schedule, so each expectation is
            ' polled: first a Current status for the save, then a Trashed status after the delete.
            Assert.True(Await StoreFixture.WaitUntil(Function() changes.Any(Function(c) c.ID = id)))
            Assert.Equal(DocumentStati.Current, changes.First(Function(c) c.ID = id).Status)
            Await DB.DeleteAsync(id)
            Assert.True(Await StoreFixture.WaitUntil(Function() changes.Any(Function(c) c.ID = id AndAlso c.Status = DocumentStati.Trashed)))
        Finally
            Messenger.Default.Unregister(recipient)
            ' This runs even when an assertion above fails.
            If DB.DatabaseWatcher IsNot Nothing Then DB.DatabaseWatcher.IsWatching = False
        End Try
    End Function

    <Fact>
    Public Async Function AttachListAndRemoveAnAttachmentEntry() As Task
        Dim id = StoreFixture.NewID()
        Await F.SaveAsync(id, StoreFixture.Fields("title", "with attachment"))
        ' The entry holds only metadata (ID, file name, content type and media link), and this
        ' test sends no file content.
        Dim attachment As New CosmosDBAccessProvider.AttachmentBase With {
            .Id = StoreFixture.NewID(), .OriginalFilename = "plan.pdf", .ContentType = "application/pdf", .MediaLink = "blob://plan"}

        Assert.True(Await DB.AttachAsync(id, attachment))
        ' The selector returns each entry unchanged, and exactly one entry, the attached one, must
        ' be listed.
        Dim listed = Await DB.GetAttachments(Of CosmosDBAccessProvider.AttachmentBase)(id, Function(a) a)
        Assert.Equal("plan.pdf", Assert.Single(listed).OriginalFilename)

        ' Removing the same entry must leave the attachment list empty.
        Assert.True(Await DB.RemoveAttachmentAsync(id, attachment))
        Assert.Empty(Await DB.GetAttachments(Of CosmosDBAccessProvider.AttachmentBase)(id, Function(a) a))
    End Function
End Class
