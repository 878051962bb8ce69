' Looks up one permission of a user in the configured Cosmos DB database. CheckIfUserHasPermission
' gets a client from the configured connector and reads the permission by database name, user id
' and permission id. A not-found response becomes Nothing, while every other client failure
' propagates. A delegate type for asynchronous processing of raw JSON by id is also declared here.
Imports Microsoft.Azure.Documents
Imports GalaSoft.MvvmLight.Messaging
Imports pelnevio.Common.Logging
Imports Microsoft.Azure.Documents.Client
Imports Microsoft.Azure.Documents.Linq
Imports System.Linq.Expressions
Imports pelnevio.Common.Utilities
Imports System.Runtime.CompilerServices
Imports pelnevio.Common.Logging.Extensions
Imports Newtonsoft.Json
Imports System.Net.Http

Partial Public Class CosmosDBAccessProvider
  Inherits UniqueModelBase


#Region "User"

      Public Async Function CheckIfUserHasPermission(userID As String, permissionID As String) As Task(Of Permission)

      log.Trace("checking if user {0} is allowed to access {1}", Function() New Object() {userID, permissionID})

      Dim client As DocumentClient = Await Config.Connector.ServeClientAsync

      Dim result As Permission
      Try
        result = (Await client.ReadPermissionAsync(UriFactory.CreatePermissionUri(Config.DatabaseName, userID, permissionID))).Resource
      Catch e As DocumentClientException
        ' A 404 means the permission could not be found, so the caller gets Nothing instead of an
        ' exception; any other status code is rethrown unchanged.
        If e.StatusCode = System.Net.HttpStatusCode.NotFound Then
          log.Warn("no Permission found")
          result = Nothing
        Else
          Throw
        End If
      End Try

      Return result

    End Function

#End Region


  Public Delegate Function RawJSONProcessorAsync(Of TResult)(ByVal id As String, ByVal json As String) As Task(Of TResult)



End Class
