' Lists a document's attachments and the IDs of attachment libraries in Cosmos DB, and runs named
' server-side stored procedures. The attachment methods get a DocumentClient from Config.Connector
' and address resources by Config.DatabaseName plus the given collection. The stored-procedure
' methods go through ExecuteStoredProcedureAsync or ExecuteStoredProcedureAsyncNew. Only
' GetStoredProcedureResultAsync checks the status code; the other wrappers return the raw
' StoredProcedureResponse for the caller to inspect.
Imports Microsoft.Azure.Documents
Imports Microsoft.Azure.Documents.Client
Imports Newtonsoft.Json.Linq
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Syrenia
Imports System.Net
Imports Microsoft.Azure.Documents.Linq


Partial Public Class CosmosDBAccessProvider
    Inherits UniqueModelBase

#Region "Attachments"
    Public Async Function ListAttachments(libraryID As String, collection As String) As Task(Of IEnumerable(Of Attachment))
        Dim client As DocumentClient = Await Config.Connector.ServeClientAsync
        Dim docUri As Uri = UriFactory.CreateDocumentUri(Config.DatabaseName, collection, libraryID)

        ' The feed is read from the document's attachments sub-path, with feed options built from
        ' the ID minus its first four characters, so libraryID must be the full document ID and at
        ' least four characters long.
        Dim feed As FeedResponse(Of Attachment) = Await client.ReadAttachmentFeedAsync(docUri.ToString & "/attachments", GetFeedOptions(libraryID.Substring(4)))
        Return feed
    End Function

    Public Async Function ListAttachmentLibraryIDs(collection As String) As Task(Of IEnumerable(Of String))
        Dim client As DocumentClient = Await Config.Connector.ServeClientAsync
        Dim q As New StringQuery("SELECT VALUE c.id FROM c WHERE StartsWith(c.id,'att')")
        Dim res As IEnumerable(Of String) = Await ListValues(Of String)(q, collection, True)
        ' IDs come back without their first four characters (e.g. "att_x1" becomes "x1"), so a
        ' value needs that prefix restored before it is passed to ListAttachments.
        Return res.Select(Function(s) s.Substring(4))
    End Function


#End Region

#Region "StoredProcedures"
    Public Async Function GetStoredProcedureResultAsync(Of T)(procedureName As String, collection As String, ParamArray parameters() As Object) As Task(Of T)
        Dim response As StoredProcedureResponse(Of T) = Await ExecuteStoredProcedureAsync(Of T)(procedureName, collection, parameters)
        ' Any other status, including other 2xx codes, raises FrameworkException instead of
        ' returning a value.
        If response.StatusCode = HttpStatusCode.OK Then
            Return response.Response
        Else
            Throw New FrameworkException("Error in Response")
        End If
    End Function

    Public Async Function BulkInsert(collection As String, documents As String) As Task(Of StoredProcedureResponse(Of String))
        ' The whole batch travels as one string argument, and the response is returned without a
        ' status check.
        Dim res As StoredProcedureResponse(Of String) = Await ExecuteStoredProcedureAsync(Of String)("bulkInsert", collection, documents)
        Return res
    End Function

    Public Async Function LoadParentDefinition(collection As String, projectID As String, definitionPath As String) As Task(Of StoredProcedureResponse(Of List(Of Document)))
        Dim res As StoredProcedureResponse(Of List(Of Document)) = Await ExecuteStoredProcedureAsync(Of List(Of Document))("getResourceFileFromParentProject", collection, projectID, definitionPath)
        Return res
    End Function


#End Region

    Public Async Function DeleteDocument(collection As String, documentID As String) As Task(Of StoredProcedureResponse(Of String))
        ' The document ID is supplied twice, as both procedure arguments, through
        ' ExecuteStoredProcedureAsyncNew rather than ExecuteStoredProcedureAsync.
        Dim res As StoredProcedureResponse(Of String) = Await ExecuteStoredProcedureAsyncNew(Of String)("deleteTodoDocument", collection, documentID, documentID)
        Return res
    End Function

    Public Async Function UpsertDocument(collection As String, document As JObject) As Task(Of StoredProcedureResponse(Of WriteItemFeedback))
        ' The JObject is passed as it is, and the caller must judge success from the returned
        ' WriteItemFeedback response.
        Dim res As StoredProcedureResponse(Of WriteItemFeedback) = Await ExecuteStoredProcedureAsync(Of WriteItemFeedback)("upsertTodoDocument", collection, document)
        Return res
    End Function

End Class
