Imports System.Net
Imports Microsoft.Azure.Documents
Imports Microsoft.Azure.Documents.Client
Imports Newtonsoft.Json.Linq
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Syrenia

''' <summary>
''' 012's own calls against the running Cosmos DB stand-in.
''' </summary>
Public Class CosmosDBAccessProviderTests
    Implements IClassFixture(Of StandIn)

    Private ReadOnly S As StandIn

    Public Sub New(standIn As StandIn)
        S = standIn
    End Sub

    ''' <summary>
    ''' Format "N" gives 32 lowercase hex digits without dashes; these serve as document IDs, ids,
    ''' session names and counter names, so tests in the shared collection never meet each other's
    ''' data.
    ''' </summary>
    Private Shared Function NewID() As String
        Return Guid.NewGuid().ToString("N")
    End Function

    ''' <summary>One version of a todo document: id, _INF (partitioned by DocumentID) and _DAT.</summary>
    Private Shared Function Version(docID As String, text As String, Optional definitionID As String = "test.Item") As JObject
        ' Each call makes a new "id" but keeps the given docID as DocumentID and PartitionKey, so
        ' two calls with one docID give two versions of one document in one partition;
        ' DocumentStatus starts at 1.
        Return New JObject From {
            {"id", NewID()},
            {"_INF", New JObject From {{"PartitionKey", docID}, {"DocumentID", docID}, {"DocumentStatus", 1}, {"DefinitionID", definitionID}}},
            {"_DAT", New JObject From {{"text", text}}}}
    End Function

    ''' <summary>
    ''' Collects what ExecuteSQLQueryAsyncNew delivers: item ids go into a ConcurrentBag, which
    ''' stays consistent if results arrive from several tasks at once, and metrics updates go into a
    ''' plain list.
    ''' </summary>
    Private Class Receiver
        Implements SqlQueryBalancerNew(Of JObject).IQueryBalancerReciever
        Public ReadOnly Items As New Concurrent.ConcurrentBag(Of String)
        Public ReadOnly Updates As New List(Of BalancerMetrics)

        Public Function RecieveResult(item As JObject) As Task(Of Boolean) Implements SqlQueryBalancerNew(Of JObject).IQueryBalancerReciever.RecieveResult
            ' Only the id is kept; the test then checks with Distinct that no item arrived twice.
            Items.Add(item("id").ToString())
            Return Task.FromResult(True)
        End Function

        Public Sub RecieveUpdate(metrics As BalancerMetrics) Implements SqlQueryBalancerNew(Of JObject).IQueryBalancerReciever.RecieveUpdate
            ' Copies ItemCount and Done into a new object, so the recorded values stay as they
            ' were at this update even if the passed object changes later.
            Updates.Add(New BalancerMetrics With {.ItemCount = metrics.ItemCount, .Done = metrics.Done})
        End Sub
    End Class

    ''' <summary>
    ''' Starts at 1000 and steps by one; three calls for one name must give 1000, 1001, 1002, so the
    ''' provider hands out FirstID on the first call and NextID of the stored value after that.
    ''' </summary>
    Private Class Counter
        Inherits UniqIDFactory(Of Long)
        Public Overrides ReadOnly Property FirstID As Long
            Get
                Return 1000
            End Get
        End Property
        Public Overrides Function NextID(currentID As Long) As Long
            Return currentID + 1
        End Function
    End Class

    <Fact>
    Public Async Function CreateTodoCollectionInstallsProceduresTriggerAndUdf() As Task
        ' Created holds the result of CreateTodoCollection from the fixture's constructor.
        Assert.True(S.Created)
        Dim client = S.Client()
        Dim coll = UriFactory.CreateDocumentCollectionUri("todo.service", S.Collection)

        Dim procedures = (Await client.ReadStoredProcedureFeedAsync(coll)).Select(Function(p) p.Id).ToList()
        For Each name In {"getCurrentTodoDocument", "bulkInsert", "getResourceFileFromParentProject", "deleteTodoDocument", "upsertTodoDocument", "keepSessionAlive", "bulkDeleteSproc"}
            Assert.Contains(name, procedures)
        Next
        Assert.Contains("setPreviousDocumentsToOutdated", (Await client.ReadTriggerFeedAsync(coll)).Select(Function(t) t.Id))
        Assert.Contains("dbTime", (Await client.ReadUserDefinedFunctionFeedAsync(coll)).Select(Function(u) u.Id))

        ' an existing collection counts as made
        Assert.True(Await S.Provider.CreateTodoCollection(S.Collection))
        ' the UDF gives the database clock (ms since 1970)
        Dim before = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds()
        Dim dbTime = Await S.Provider.CurrentDBTime(S.Collection)
        ' Allows one minute of clock difference either way between this machine and the database.
        Assert.InRange(dbTime, before - 60000, DateTimeOffset.UtcNow.ToUnixTimeMilliseconds() + 60000)
    End Function

    <Fact>
    Public Async Function SecondVersionBecomesCurrentAndFirstIsOutdated() As Task
        Dim docID = NewID()
        Dim first = Await S.Provider.UpsertDocumentNew(S.Collection, docID, Version(docID, "first"))
        ' Both upserts use the same docID, so the second is a new version of the same document.
        Dim second = Await S.Provider.UpsertDocumentNew(S.Collection, docID, Version(docID, "second"))

        Dim current = Await S.Provider.GetDocument(S.Collection, docID)
        ' The current document is the second version: it has second's DatabaseID and text, and it
        ' was given a positive Timestamp.
        Assert.Equal(second.DatabaseID, current.GetPropertyValue(Of String)("DatabaseID"))
        Assert.Equal("second", current.GetPropertyValue(Of JObject)("_DAT")("text").ToString())
        Assert.True(current.GetPropertyValue(Of JObject)("_INF")("Timestamp").Value(Of Long)() > 0)

        Dim old = Await S.Provider.GetItemAsync(first.DatabaseID, S.Collection, docID)
        ' The first version, read directly by its DatabaseID, has moved from status 1 to 2, which
        ' the test name calls outdated.
        Assert.Equal(2, old.GetPropertyValue(Of JObject)("_INF")("DocumentStatus").Value(Of Integer)())
    End Function

    <Fact>
    Public Async Function BalancersReadEveryPageOfALargeResult() As Task
        ' A DefinitionID unique to this run keeps the query to exactly the 250 items written here.
        Dim definitionID = "paged." & NewID()
        For i = 1 To 250
            ' 201 is HTTP Created, so every write made a new item.
            Assert.Equal(201, Await S.Provider.WriteItemAsync(S.Collection, Version(NewID(), i.ToString(), definitionID)))
        Next
        Dim sql = $"SELECT * FROM c WHERE c._INF.DefinitionID = '{definitionID}'"

        Dim receiver As New Receiver
        Dim count = Await S.Provider.ExecuteSQLQueryAsyncNew(Of JObject)(S.Collection, New StringQuery(sql), receiver)
        Assert.Equal(250L, count)
        Assert.Equal(250, receiver.Items.Distinct().Count())
        ' pages of at most 100 items: three page updates, then the final one
        Assert.Equal(4, receiver.Updates.Count)
        ' The last update carries the total over all pages: 100, 200, then 250.
        Assert.Equal(250L, receiver.Updates.Last().ItemCount)
        Assert.True(receiver.Updates.Last().Done)

        ' RunSQLQueryAsync collects every page into RawResults without a receiver, and must also
        ' give 250 distinct ids.
        Dim result = Await S.Provider.RunSQLQueryAsync(Of JObject)(S.Collection, New StringQuery(sql))
        Assert.True(result.Success)
        Assert.Equal(250L, result.Count)
        Assert.Equal(250, result.RawResults.Select(Function(d) d("id").ToString()).Distinct().Count())

        ' ORDER BY pages through one query object: all items, in order
        Dim ordered = Await S.Provider.RunSQLQueryAsync(Of JObject)(S.Collection, New StringQuery(sql & " ORDER BY c._INF.DocumentID"))
        Assert.True(ordered.Success)
        Dim keys = ordered.RawResults.Select(Function(d) d("_INF")("DocumentID").ToString()).ToList()
        Assert.Equal(250, keys.Count)
        ' The keys are 32 lowercase hex digits, so ordinal comparison leaves no case or culture
        ' choice that could disagree with the query's order.
        Assert.Equal(keys.OrderBy(Function(k) k, StringComparer.Ordinal), keys)
    End Function

    <Fact>
    Public Async Function StoredProcedureReadsCurrentVersionAndDeleteTrashesAll() As Task
        Dim docID = NewID()
        Await S.Provider.UpsertDocumentNew(S.Collection, docID, Version(docID, "first"))
        Await S.Provider.UpsertDocumentNew(S.Collection, docID, Version(docID, "second"))

        ' Reads through the stored procedure and returns the response with its status code;
        ' "second" shows it picked the current version.
        Dim response = Await S.Provider.GetDocumentNew(S.Collection, docID)
        Assert.Equal(HttpStatusCode.OK, response.StatusCode)
        Assert.Equal("second", response.Response.GetPropertyValue(Of JObject)("_DAT")("text").ToString())

        Dim deleted = Await S.Provider.DeleteDocument(S.Collection, docID)
        ' The delete answers "2", the number of versions written above, as a string.
        Assert.Equal("2", deleted.Response)
        ' no current version is left: the procedure fails and the provider answers Nothing
        Assert.Null(Await S.Provider.GetDocumentNew(S.Collection, docID))
    End Function

    <Fact>
    Public Async Function SessionPingAnswersWithDatabaseClock() As Task
        Dim sessionID = NewID()
        ' WriteSession returns the session document's id: "_session_" followed by the session ID.
        Assert.Equal("_session_" & sessionID, Await S.Provider.WriteSession(S.Collection, New SessionInfo("user", "client", sessionID)))
        Dim first = Await S.Provider.PingSession(S.Collection, sessionID)
        Dim docID = NewID()
        Await S.Provider.UpsertDocumentNew(S.Collection, docID, Version(docID, "after ping"))
        Dim stamped = (Await S.Provider.GetDocument(S.Collection, docID)).GetPropertyValue(Of JObject)("_INF")("Timestamp").Value(Of Long)()
        ' stamps and pings share the database clock, so a later save is never older than the ping
        Assert.True(stamped >= first)
        ' The second ping comes after the save, so the chain is first ping ≤ stamp ≤ second ping.
        Assert.True(Await S.Provider.PingSession(S.Collection, sessionID) >= stamped)
    End Function

    <Fact>
    Public Async Function UniqueIDCounterHandsOutConsecutiveIDs() As Task
        Dim name = NewID()
        ' A new name per run makes the counter start fresh at Counter's FirstID.
        Assert.Equal(1000L, Await S.Provider.GetUniqueID(S.Collection, name, New Counter))
        Assert.Equal(1001L, Await S.Provider.GetUniqueID(S.Collection, name, New Counter))
        Assert.Equal(1002L, Await S.Provider.GetUniqueID(S.Collection, name, New Counter))
    End Function

    <Fact>
    Public Async Function DataPermissionTokenIsReusedAndOpensTheCollection() As Task
        Dim user = "user-" & NewID()
        Dim first = Await S.Provider.GetDataPermission(user, S.Collection)
        Dim second = Await S.Provider.GetDataPermission(user, S.Collection)
        ' A second request for the same user and collection yields the same token, so the first
        ' permission is reused rather than replaced.
        Assert.Equal(first.Token, second.Token)
        Assert.True(second.IsStillValid())

        Dim docID = NewID()
        Dim written = Await S.Provider.UpsertDocumentNew(S.Collection, docID, Version(docID, "shared"))
        ' A second provider reaches the database with only that token, through the same
        ' certificate handler, and must read a document the master-key provider wrote.
        Dim tokenConnector As New CosmosDBClient(StandIn.Endpoint, Function() Task.FromResult(second.Token)) With {.HttpHandler = StandIn.AcceptStandInCertificate()}
        Dim tokenProvider As New CosmosDBAccessProvider(New TokenConfig With {.Connector = tokenConnector}, Nothing)
        Dim doc = Await tokenProvider.GetItemAsync(written.DatabaseID, S.Collection, docID)
        Assert.Equal("shared", doc.GetPropertyValue(Of JObject)("_DAT")("text").ToString())
    End Function

    <Fact>
    Public Async Function ReadOfMissingDocumentFailsWithNotFound() As Task
        ' Unlike GetDocumentNew, which answers Nothing, GetItemAsync throws for a missing
        ' document, and the exception carries 404.
        Dim ex = Await Assert.ThrowsAsync(Of DocumentClientException)(Function() S.Provider.GetItemAsync("missing-" & NewID(), S.Collection, "nobody"))
        Assert.Equal(HttpStatusCode.NotFound, ex.StatusCode.Value)
    End Function

    ''' <summary>
    ''' Adds nothing to CosmosDBConfigBase; it gives the token provider its own config type to carry
    ''' the token connector.
    ''' </summary>
    Private Class TokenConfig
        Inherits CosmosDBConfigBase
    End Class
End Class
