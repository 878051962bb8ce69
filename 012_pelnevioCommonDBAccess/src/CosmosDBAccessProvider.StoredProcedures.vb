' Runs stored procedures against Cosmos DB through the shared DocumentClient from
' Config.Connector, and provisions new partitioned collections together with their server-side
' scripts. Both execution helpers build the procedure URI from Config.DatabaseName, the collection
' and the procedure name. The newer helper also scopes the call to one partition key, counts the
' response status and turns any failure into Nothing. CreateTodoCollection loads an embedded
' indexing policy and partitions on /_INF/PartitionKey. It installs stored procedures, triggers
' and UDFs from Resources only when the collection is newly created, so a rerun leaves existing
' scripts as they are.
Option Strict Off
Option Explicit On

Imports Microsoft.Azure.Documents
Imports Microsoft.Azure.Documents.Client
Imports Microsoft.Azure.Documents.Linq

Imports System.Threading.Tasks

Imports pelnevio.Common.Utilities
Imports pelnevio.Common.DBAccessInterfaces
Imports pelnevio.Common.DBAccessInterfaces.Exceptions
Imports System.Net.Http
Imports pelnevio.Common.Interfaces
Imports pelnevio.Common.DBAccess.JsonModels
Imports Newtonsoft.Json
Imports pelnevio.Common.Utilities.Time
Imports Polly
Imports System.Threading.Tasks.Dataflow
Imports System.Dynamic
Imports CosmosDBResources
Imports pelnevio.Common.DBAccess.Configuration
Imports Newtonsoft.Json.Linq
Imports pelnevio.Common.Models.DocumentModels

Partial Public Class CosmosDBAccessProvider
    Inherits UniqueModelBase


#Region " - - - - - - - - - - - - - - - - - - Storded Procedures & SQL Calls- - - - - - - - - - - - - - - - - - - "
    ''' <summary>
    ''' Executes a stored procedure and returns its response.
    ''' </summary>
    ''' <typeparam name="TValue">The type of the return value of the stored procedure.</typeparam>
    ''' <param name="procedureName">The stored procedure name.</param>
    ''' <param name="collection">The name of the document collection.</param>
    ''' <param name="params">The list of parameters.</param>
    ''' <returns>The response of the stored procedure.</returns>
    Private Async Function ExecuteStoredProcedureAsync(Of TValue)(procedureName As String, collection As String, ParamArray params As Object()) As Task(Of StoredProcedureResponse(Of TValue))
        log.Debug(">>>>>>>>>>>>>>>>>>Calling Stored Procedure" + procedureName)
        Dim _Client = Await Config.Connector.ServeClientAsync
        ' No RequestOptions are passed, so no partition key is sent. The ParamArray values are
        ' handed to the SDK as the procedure's arguments, in order.
        Return Await _Client.ExecuteStoredProcedureAsync(Of TValue)(UriFactory.CreateStoredProcedureUri(Config.DatabaseName, collection, procedureName), params)
    End Function

    Private Async Function ExecuteStoredProcedureAsyncNew(Of TValue)(procedureName As String, collection As String, partitionKey As String, ParamArray params As Object()) As Task(Of StoredProcedureResponse(Of TValue))
        Dim _Client As DocumentClient = Await Config.Connector.ServeClientAsync
        Dim StoredProcedureUri As Uri = UriFactory.CreateStoredProcedureUri(Config.DatabaseName, collection, procedureName)
        Dim RequestOptions As New RequestOptions
        ' A stored procedure in a partitioned collection runs inside a single logical partition,
        ' so this key decides which documents the script can read or write.
        RequestOptions.PartitionKey = New PartitionKey(partitionKey)

        Dim response As StoredProcedureResponse(Of TValue)
        Try
            response = Await _Client.ExecuteStoredProcedureAsync(Of TValue)(StoredProcedureUri, RequestOptions, params)
            ' Only calls that return a response are counted; the exception path skips the counter.
            _DBLogger.CountRequest(response.StatusCode)
        Catch ex As Exception
            log.Error(ex, "Error while Executing Stored Procedure {0} with params {1}", Function() {procedureName, params})
            ' Callers receive Nothing instead of an exception on any failure, so they must check
            ' the result before reading StatusCode or Response.
            response = Nothing
        End Try

        Return response
    End Function

    ''' <summary>
    ''' Returns True on success or when the collection already exists, and False after logging any
    ''' exception.
    ''' </summary>
    Public Async Function CreateTodoCollection(newCollectionName As String, Optional dedicatedThroughput As Integer = -1) As Task(Of Boolean)


        Try

            Dim _Client As DocumentClient = Await Config.Connector.ServeClientAsync
            Dim IndexingPolicy As IndexingPolicy
            Using Stream As System.IO.Stream = Resources.GetStream("indexing_policy")
                IndexingPolicy = Microsoft.Azure.Documents.JsonSerializable.LoadFrom(Of IndexingPolicy)(Stream)
            End Using

            Dim PartitionKey As New PartitionKeyDefinition

            ' Every document in the new collection is partitioned by the PartitionKey property
            ' inside its _INF object.
            PartitionKey.Paths.Add("/_INF/PartitionKey")

            Dim sourceCollection As New DocumentCollection With {.Id = newCollectionName, .IndexingPolicy = IndexingPolicy, .PartitionKey = PartitionKey}

            Dim collectionResponse As ResourceResponse(Of DocumentCollection)

            ' Only a positive value reserves throughput for the collection. For example, 400 sends
            ' OfferThroughput 400, while the default of -1 or a value of 0 takes the Else branch
            ' without RequestOptions.
            If (dedicatedThroughput > 0) Then
                Dim RequestOptions As New RequestOptions() With {.OfferThroughput = dedicatedThroughput}
                collectionResponse = Await _Client.CreateDocumentCollectionIfNotExistsAsync(UriFactory.CreateDatabaseUri(Config.DatabaseName), sourceCollection, RequestOptions)
            Else
                collectionResponse = Await _Client.CreateDocumentCollectionIfNotExistsAsync(UriFactory.CreateDatabaseUri(Config.DatabaseName), sourceCollection)
            End If

            Dim collection As DocumentCollection = collectionResponse.Resource

            ' CreateDocumentCollectionIfNotExistsAsync returns the existing collection with a
            ' status other than Created when the id is taken. Scripts are therefore installed only
            ' once, which avoids conflicts from re-creating scripts that already exist.
            If collectionResponse.StatusCode = Net.HttpStatusCode.Created Then
                log.Info("Created Collection {0} at {1}. Creating stored Procedures", Function() {collection.Id, collection.SelfLink})

                Dim sp As StaticResource

                For Each sp In Resources.GetStoredProcedures

                    ' Each procedure body gets a one-line marker comment prepended, and the new
                    ' collection's SelfLink addresses where it is created.
                    Dim response As ResourceResponse(Of StoredProcedure) = Await _Client.CreateStoredProcedureAsync(collection.SelfLink, New StoredProcedure With {.Id = sp.Name, .Body = "/**** SP CREATED BY TODO.SERVICE  ****/" + Environment.NewLine + sp.Body})
                    log.Info("Created Stored Procedure {0} at {1}", Function() {response.Resource.Id, response.Resource.SelfLink})

                Next

                ' The pre-trigger and the UDF that UpsertDocumentNew and CurrentDBTime call.
                For Each tr As StaticResource In Resources.GetTriggers
                    ' Every trigger from Resources is registered as a pre-trigger for all
                    ' operations, whatever its body expects.
                    Dim response As ResourceResponse(Of Trigger) = Await _Client.CreateTriggerAsync(collection.SelfLink, New Trigger With {.Id = tr.Name, .Body = tr.Body, .TriggerType = TriggerType.Pre, .TriggerOperation = TriggerOperation.All})
                    log.Info("Created Trigger {0} at {1}", Function() {response.Resource.Id, response.Resource.SelfLink})
                Next

                For Each udf As StaticResource In Resources.GetUserDefinedFunctions
                    Dim response As ResourceResponse(Of UserDefinedFunction) = Await _Client.CreateUserDefinedFunctionAsync(collection.SelfLink, New UserDefinedFunction With {.Id = udf.Name, .Body = udf.Body})
                    log.Info("Created UDF {0} at {1}", Function() {response.Resource.Id, response.Resource.SelfLink})
                Next
            Else
                log.Info("Collection {0} already exists at {1}", Function() {collection.Id, collection.SelfLink})
            End If

            Return True
        Catch ex As Exception
            log.Warn(ex, "Error while creating collection")
            ' A failure part-way through script creation also lands here. In that case the
            ' collection already exists with only some scripts, and a later call will not add the
            ' rest because the status will no longer be Created.
            Return False
        End Try


    End Function

#End Region


End Class
