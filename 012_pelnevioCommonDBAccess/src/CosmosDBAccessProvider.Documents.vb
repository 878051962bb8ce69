' Stores and reads Cosmos DB documents in the database named by Config. Each method that talks to
' the database directly first gets a client from Config.Connector.ServeClientAsync. Writes either
' create (WriteItemAsync) or upsert (UploadDocument, CreateAttachmentLibrary) into a collection
' URI built from Config.DatabaseName and the collection name. Reads find a document by its
' DocumentID, either with a parameterised query limited to one partition or through a stored
' procedure.
Imports System.Net.Http
Imports System.Threading
Imports CSharpLibrary
Imports pelnevio.Common.Utilities
Imports Microsoft.Azure.Documents.Client
Imports Microsoft.Azure.Documents
Imports Microsoft.Azure.Documents.Linq
Imports Newtonsoft.Json

Partial Public Class CosmosDBAccessProvider
    Inherits UniqueModelBase

#Region "Write"

    Public Async Function WriteItemAsync(collection As String, doc As Object) As Task(Of Integer)
        Dim CosmosDB = Await Config.Connector.ServeClientAsync

        ' This is a create, not an upsert, so an existing id is not replaced. On success the HTTP
        ' status comes back as a number, such as 201 for Created.
        Dim response = Await CosmosDB.CreateDocumentAsync(UriFactory.CreateDocumentCollectionUri(Config.DatabaseName, collection), doc)
        Return CInt(response.StatusCode)

    End Function


#End Region

#Region "Read"

    Public Async Function GetDocument(collection As String, documentID As String, Optional datParts As String = "*", Optional infParts As String = "*") As Task(Of Document)

        ' Only documents whose _INF.DocumentStatus is 1 match. The stored id is returned under the
        ' alias DatabaseID.
        Dim sql = "SELECT c._DAT AS _DAT,c._INF AS _INF ,c.id as DatabaseID FROM c WHERE ((c._INF.DocumentStatus=1) AND (c._INF.DocumentID = @documentID)) "
        Dim handler As New RequestHandlerBase(Of FeedResponse(Of Document), Exception)($"Fetching Document {documentID} failed repeatedly")

        Dim CosmosDB = Await Config.Connector.ServeClientAsync
        Dim querySpec As New SqlQuerySpec(sql, New SqlParameterCollection({New SqlParameter("@documentID", documentID)}))
        ' The partition key is the documentID itself, so the query only searches that one
        ' partition and returns at most one item per page.
        Dim queryPlan = CosmosDB.CreateDocumentQuery(Of Document)(CollectionUri(collection), querySpec,
            New FeedOptions With {.EnableCrossPartitionQuery = False, .PartitionKey = New PartitionKey(documentID), .MaxItemCount = 1}).AsQueryable

        Dim query As IDocumentQuery(Of Document) = CType(queryPlan, IDocumentQuery(Of Document))

        ' Only the first page is fetched, with up to 4 attempts through the handler. First throws
        ' if no document matched.
        Dim response = Await handler.TryThisAsync(Function() query.ExecuteNextAsync(Of Document)(CancellationToken.None), 4)
        Return response.First

    End Function

    Public Async Function GetDocumentNew(collection As String, documentID As String, Optional datParts As String = "*", Optional infParts As String = "*") As Task(Of StoredProcedureResponse(Of Document))

        log.Trace("Getting Document {0}", Function() New Object() {documentID})

        Dim response = Await ExecuteStoredProcedureAsyncNew(Of Document)("getCurrentTodoDocument", collection, documentID, documentID, datParts, infParts)

        Return response

    End Function


    Private Async Function CreateAttachmentLibrary(forDocumentID As String, collection As String) As Task(Of AttachmentLibrary)

        Dim atl As New AttachmentLibrary(forDocumentID)

        Dim CosmosDB = Await Config.Connector.ServeClientAsync

        Dim libraryUri = UriFactory.CreateDocumentCollectionUri(Config.DatabaseName, collection)
        ' The library is upserted with the request options for the owning document ID. The method
        ' returns the local instance, not the stored copy.
        Await CosmosDB.UpsertDocumentAsync(libraryUri, atl, GetRequestOptions(forDocumentID))

        Return atl
    End Function


    Public Async Function UploadDocument(doc As Object, collection As String) As Task(Of ResourceResponse(Of Document))

        Dim CosmosDB = Await Config.Connector.ServeClientAsync

        Dim libraryUri = UriFactory.CreateDocumentCollectionUri(Config.DatabaseName, collection)
        ' The upsert replaces any document with the same id, or creates a new one.
        Return Await CosmosDB.UpsertDocumentAsync(libraryUri, doc)
    End Function
#End Region

End Class
