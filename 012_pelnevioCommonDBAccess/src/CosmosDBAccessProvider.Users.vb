' Issues Cosmos DB permission tokens that grant a user access to one collection, and caches each
' issued token. GetNewPermission looks up an existing permission for the user. If there is none,
' it reads the collection, makes sure the user exists, and creates the permission. It then wraps
' the permission's token in a one-hour PermissionToken and upserts that into the permission cache
' collection. CheckIfUserExists and CreateUserIfNotExists give the existence check and the lazy
' user creation it relies on.
Imports GalaSoft.MvvmLight
Imports imUtilities
Imports pelnevio.Common.Utilities
Imports Microsoft.Azure.Documents
Imports Microsoft.Azure.Documents.Client
Imports Newtonsoft.Json
Imports pelnevio.todoService.Syrenia
Imports pelnevio.Common.CosmosDBResources

Partial Public Class CosmosDBAccessProvider
    Inherits UniqueModelBase

    Private Async Function CacheUserPermission(permissionToken As PermissionToken, collection As String) As Task

        Log.Debug("saving PermissionToken for {0} for collection {1}", Function() {permissionToken.UserID, collection})
        ' The cache key joins user ID and collection with no separator and no postfix, so user
        ' "u1" with collection "c1" gives "u1c1". Upserting under that key replaces the earlier
        ' cached token for the same pair.
        permissionToken.id = permissionToken.UserID & collection
        Dim doClient = Await Config.Connector.ServeClientAsync().ConfigureAwait(False)
        ' Request options are built from the user ID, so cache writes are scoped per user.
        Await doClient.UpsertDocumentAsync(
            UriFactory.CreateDocumentCollectionUri(Config.DatabaseName, _PermissionCacheCollection),
            permissionToken,
            GetRequestOptions(permissionToken.UserID)).ConfigureAwait(False)

    End Function

    Public Async Function CheckIfUserExists(userID As String) As Task(Of Boolean)

        Try
            Dim doClient = Await Config.Connector.ServeClientAsync().ConfigureAwait(False)
            Await doClient.ReadUserAsync(UriFactory.CreateUserUri(Config.DatabaseName, userID)).ConfigureAwait(False)
            Return True
        Catch ex As DocumentClientException
            ' Only NotFound counts as "user absent"; any other service error is rethrown to the
            ' caller.
            If ex.StatusCode = System.Net.HttpStatusCode.NotFound Then
                Log.Debug("DBuser not found")
                Return False
            Else
                Throw
            End If
        End Try

    End Function

    Public Async Function CreateUserIfNotExists(userID As String) As Task

        Dim exists = Await CheckIfUserExists(userID).ConfigureAwait(False)
        If Not exists Then
            Log.Debug("user {0} does not exist, creating", Function() {userID})
            Dim doClient = Await Config.Connector.ServeClientAsync().ConfigureAwait(False)
            Await doClient.CreateUserAsync(
               UriFactory.CreateDatabaseUri(Config.DatabaseName),
               New User() With {
                   .Id = userID
               }).ConfigureAwait(False)
        End If

    End Function

    Private Async Function GetNewPermission(userId As String, collectionID As String, mode As PermissionMode, keyPostFix As String) As Task(Of PermissionToken)

        Dim token As PermissionToken

        Log.Debug("issuing new permission for {0} {1}", Function() {userId, collectionID})
        Dim permissionID = collectionID & keyPostFix
        ' The permission ID is the collection plus the postfix, so "orders" with postfix "_rw"
        ' looks up "orders_rw". A Nothing result leads to creating the permission.
        Dim permission = Await CheckIfUserHasPermission(userId, permissionID).ConfigureAwait(False)
        If permission Is Nothing Then
            Log.Debug("creating {1} permission for {0} for first time", Function() {userId, permissionID})
            Dim doClient = Await Config.Connector.ServeClientAsync().ConfigureAwait(False)
            ' The collection is read first because the permission must reference its self link.
            Dim collection = Await doClient.ReadDocumentCollectionAsync(UriFactory.CreateDocumentCollectionUri(Config.DatabaseName, collectionID)).ConfigureAwait(False)

            Dim newPermission As New Permission With {
                .PermissionMode = mode,
                .ResourceLink = collection.Resource.SelfLink,
                .Id = permissionID
            }

            ' The user must exist before a permission can be created under its URI.
            Await CreateUserIfNotExists(userId).ConfigureAwait(False)

            Dim perms = Await doClient.CreatePermissionAsync(UriFactory.CreateUserUri(Config.DatabaseName, userId), newPermission).ConfigureAwait(False)

            permission = perms.Resource
        End If

        ' This guard also catches a create call that returned no resource.
        If permission Is Nothing Then
            Throw New FrameworkException("Could not create permission in Cosmos DB")
        End If

        ' New TimeSpan(1, 0, 0) is one hour.
        token = New PermissionToken(userId, permission.Token, New TimeSpan(1, 0, 0))
        Await CacheUserPermission(token, collectionID).ConfigureAwait(False)

        Return token


    End Function

End Class
