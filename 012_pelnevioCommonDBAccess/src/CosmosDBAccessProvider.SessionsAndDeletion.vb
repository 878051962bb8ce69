' Wraps Cosmos DB document and stored-procedure calls for writing documents and sessions, reading
' server time, keeping sessions alive and deleting documents. Each method gets its client from
' Config.Connector.ServeClientAsync and builds collection addresses with CollectionUri or
' UriFactory. Bulk deletion runs a server stored procedure repeatedly until it stops reporting a
' continuation, and adds up the deleted counts.
Imports Microsoft.Azure.Documents
Imports Microsoft.Azure.Documents.Client
Imports Microsoft.VisualBasic.CompilerServices
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Polly
Imports System.Collections.ObjectModel
Imports System.Net
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities

Partial Public Class CosmosDBAccessProvider
    Inherits UniqueModelBase

    ''' <summary>
    ''' Creates the document with the server pre-trigger setPreviousDocumentsToOutdated, which runs
    ''' before the insert. Returns the new id and the server timestamp as ticks.
    ''' </summary>
    Public Async Function UpsertDocumentNew(collection As String, partitionKey As String, document As Newtonsoft.Json.Linq.JObject) As Task(Of Utilities.WriteItemFeedback)
        Dim re = Await (Await Config.Connector.ServeClientAsync()).CreateDocumentAsync(CollectionUri(collection), document, New RequestOptions() With {
            .PreTriggerInclude = New String() {"setPreviousDocumentsToOutdated"}
        })
        Dim output As New WriteItemFeedback() With {
            .DatabaseID = re.Resource.Id,
            .Timestamp = re.Resource.Timestamp.Ticks
        }
        Return output
    End Function

    Public Async Function CurrentDBTime(collection As String) As Task(Of Long)
        ' Evaluates the dbTime UDF on the server and returns the first value of the result list.
        Return (Await Config.Connector.ServeClientAsync()).CreateDocumentQuery(Of Int64)(CollectionUri(collection), "SELECT VALUE udf.dbTime()").ToList().First()
    End Function

    Public Async Function WriteSession(collection As String, info As SessionInfo) As Task(Of String)
        ' Takes the partition key from info._INF.PartitionKey and returns the id of the stored
        ' session document.
        Dim resp As ResourceResponse(Of Document) = Await (Await Config.Connector.ServeClientAsync()).CreateDocumentAsync(CollectionUri(collection), info, GetRequestOptions(info._INF.PartitionKey))
        Return resp.Resource.Id
    End Function

    Public Async Function PingSession(collection As String, sessionID As String) As Task(Of Long)
        ' Passes "_SessionsMeta" and the session id to the keepSessionAlive procedure and returns
        ' the number it yields.
        Dim resp As StoredProcedureResponse(Of Long) = Await ExecuteStoredProcedureAsyncNew(Of Long)("keepSessionAlive", collection, "_SessionsMeta", sessionID)
        Return resp.Response
    End Function

    Public Async Function TruncateCollection(collection As String) As Task(Of Long)
        ' Selects every document, so the return value is the total number deleted.
        Dim result As Long = Await BulkDelete(collection, "SELECT * FROM C")
        Return result
    End Function

    Public Async Function DeleteByDatabaseID(collection As String, id As String, pk As String) As Task(Of Boolean)
        ' The partition key is required to address the document; 200 OK or 204 No Content counts as success.
        Dim rr As ResourceResponse(Of Document) = Await (Await Config.Connector.ServeClientAsync()).DeleteDocumentAsync(UriFactory.CreateDocumentUri(Config.DatabaseName, collection, id), New RequestOptions() With {.PartitionKey = New Microsoft.Azure.Documents.PartitionKey(pk)})
        Return rr.StatusCode = HttpStatusCode.OK OrElse rr.StatusCode = HttpStatusCode.NoContent
    End Function

    ''' <summary>
    ''' Each call runs the procedure once and carries the running total into the next call. For
    ''' example, 100 deleted with continuation and then 30 without gives 0+100+30 = 130.
    ''' </summary>
    Private Async Function BulkDelete(collection As String, queryString As String, Optional carry As Long = 0) As Task(Of Long)
        Dim response = Await ExecuteStoredProcedureAsync(Of BulkDeleteProcedureResponse)("bulkDeleteSproc", collection, queryString)

        If response.Response.continuation = True Then
            Return Await BulkDelete(collection, queryString, carry + response.Response.deleted)
        Else
            Return carry + response.Response.deleted
        End If
    End Function

End Class
