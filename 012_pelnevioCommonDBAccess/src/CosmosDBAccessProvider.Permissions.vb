' Hands out unique IDs from a counter document in a Cosmos DB collection, and looks up or obtains
' a user's Cosmos DB permission tokens. GetUniqueID reads the counter, hands back its current
' value and saves the next one, starting over whenever another caller changed the counter in
' between. GetDataPermission and GetServicePermission first ask GetCachedUserPermission for a
' still-valid token from the permission cache collection, and only on a miss call
' GetNewPermission. GetPermissions gathers every permission of a user across result pages.
Option Explicit On
Imports System.Net
Imports pelnevio.Common.Utilities

Imports Microsoft.Azure.Documents
Imports Microsoft.Azure.Documents.Client

Imports System.Threading.Tasks

Imports pelnevio.Common.DBAccess.CosmosResources.My.Resources

Partial Public Class CosmosDBAccessProvider
    Inherits pelnevio.Common.Utilities.UniqueModelBase

    Public Async Function GetUniqueID(Of T)(collectionName As String, uniqIDName As String, factory As UniqIDFactory(Of T)) As Task(Of T)
        Try
            Dim client As DocumentClient = Await Config.Connector.ServeClientAsync()

            ' The document id comes from uniqIDName alone, so all callers using the same name
            ' share one counter document.
            Dim key As String = CosmosIncrementalUniqID(Of T).GetID(uniqIDName)
            Do
                Dim uniqID As CosmosIncrementalUniqID(Of T)
                Dim etag As String = Nothing
                Try
                    Dim resp = Await client.ReadDocumentAsync(Of CosmosIncrementalUniqID(Of T))(DocumentUri(collectionName, key), GetRequestOptions(uniqIDName))
                    If resp.StatusCode = HttpStatusCode.NotFound Then
                        uniqID = New CosmosIncrementalUniqID(Of T)(uniqIDName) With {.UID = factory.FirstID}
                    Else
                        uniqID = resp.Document
                        ' The etag is kept so the later save only succeeds if the document is
                        ' unchanged; a Nothing etag marks a counter that does not exist yet, which
                        ' sends the save to CreateDocumentAsync.
                        etag = resp.ResponseHeaders("etag")
                    End If
                Catch ex As DocumentClientException When ex.StatusCode = HttpStatusCode.NotFound
                    ' Only a missing document starts the counter at factory.FirstID.
                    uniqID = New CosmosIncrementalUniqID(Of T)(uniqIDName) With {.UID = factory.FirstID}
                End Try

                ' The caller gets the value that was read, not the next one: if the stored UID is
                ' 5, assignedID is 5 and the document is saved holding factory.NextID(5).
                Dim assignedID As T = uniqID.UID
                uniqID.UID = factory.NextID(assignedID)

                ' Create makes the counter document on first use; after that the upsert only
                ' replaces the version that was read. If another caller saved first, read again.
                Try
                    If etag Is Nothing Then
                        Await client.CreateDocumentAsync(CollectionUri(collectionName), uniqID)
                    Else
                        Dim opts As New RequestOptions With {.AccessCondition = New AccessCondition With {.Type = AccessConditionType.IfMatch, .Condition = etag}}
                        Await client.UpsertDocumentAsync(CollectionUri(collectionName), uniqID, opts)
                    End If
                    ' The value is returned only after the save succeeds. A 412 from a stale etag
                    ' or a 409 from a concurrent create is caught below, and the loop reads again
                    ' with no retry limit. Other errors reach the outer catch, which logs and
                    ' rethrows.
                    Return assignedID
                Catch ex As DocumentClientException When ex.StatusCode = HttpStatusCode.PreconditionFailed OrElse ex.StatusCode = HttpStatusCode.Conflict
                End Try
            Loop
        Catch ex As Exception
            log.Error(ex, "Could Not Get UniqID")
            Throw
        End Try
    End Function

#Region "Permission"

    Public Async Function GetPermissions(userID As String) As Task(Of List(Of Permission))
        Dim client As DocumentClient = Await Config.Connector.ServeClientAsync()
        Dim options As New FeedOptions()
        Dim pFeed As New List(Of Permission)
        Do
            Dim feed As FeedResponse(Of Permission) = Await client.ReadPermissionFeedAsync(UriFactory.CreateUserUri(Config.DatabaseName, userID), options)
            For Each p As Permission In feed
                pFeed.Add(p)
            Next
            ' An empty continuation marks the last page; until then each round fetches the next
            ' page with the same options object.
            options.RequestContinuation = feed.ResponseContinuation
        Loop While Not String.IsNullOrEmpty(options.RequestContinuation)
        Return pFeed
    End Function

    Public Async Function GetDataPermission(userID As String, collection As String) As Task(Of PermissionToken)
        Dim p As PermissionToken = Await GetCachedUserPermission(userID, collection)
        If p Is Nothing Then
            ' Reached when there is no cache entry or it has expired; the new token always uses
            ' PermissionMode.All with "PK".
            p = Await GetNewPermission(userID, collection, PermissionMode.All, "PK")
        End If
        Return p
    End Function

    Public Async Function GetServicePermission(userID As String) As Task(Of PermissionToken)
        ' A fixed collection name is used here, so the cache entry id becomes userID followed by
        ' "service.data".
        Dim p As PermissionToken = Await GetCachedUserPermission(userID, "service.data")
        If p Is Nothing Then
            p = Await GetNewPermission(userID, "service.data", PermissionMode.All, "PK")
        End If
        Return p
    End Function

    Private Async Function GetCachedUserPermission(userID As String, collection As String) As Task(Of PermissionToken)
        Try
            log.Debug("Checking for cached permission for {0}", Function() {userID})
            Dim client As DocumentClient = Await Config.Connector.ServeClientAsync()
            ' The cache entry id is userID joined directly to collection, e.g. "u1" and "orders"
            ' give "u1orders".
            Dim resp As DocumentResponse(Of PermissionToken) = Await client.ReadDocumentAsync(Of PermissionToken)(UriFactory.CreateDocumentUri(Config.DatabaseName, _PermissionCacheCollection, userID & collection), GetRequestOptions(userID))
            ' An expired entry is reported as Nothing, the same as a missing one, so the callers
            ' request a fresh token.
            If resp.Document.IsStillValid Then
                log.Trace("returning Cached permission")
                Return New PermissionToken(resp.Document)

            Else
                log.Trace("Cached permission not valid")
                Return Nothing
            End If

        Catch ex As DocumentClientException When ex.StatusCode = HttpStatusCode.NotFound
            ' Only NotFound is treated as a cache miss; any other failure propagates to the
            ' caller.
            log.Warn(ex, "Cached permission not found")
            Return Nothing
        End Try
    End Function

#End Region

End Class
