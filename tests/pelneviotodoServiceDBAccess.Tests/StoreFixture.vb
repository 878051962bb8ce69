Imports System.Net.Http
Imports GalaSoft.MvvmLight.Messaging
Imports Newtonsoft.Json.Linq
Imports pelnevio.Common.DBAccess
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.Utilities.DBItemMessages
Imports pelnevio.Common.Utilities.Json
Imports pelnevio.todoService.DBAccess

''' <summary>
''' The stores as the program opens them, over the Cosmos DB stand-in (stubs/cosmosdb, started by
''' .ci/run): endpoint and key are settings (COSMOSDB_ENDPOINT, COSMOSDB_KEY) pointing at this
''' machine, and the stand-in's self-signed certificate is accepted. Each run has a database of its
''' own, so "service.data" is not shared with other test runs.
''' A save is tried once before SignIn; then the fixture signs in.
''' </summary>
Public Class StoreFixture
    Public Shared ReadOnly Endpoint As String = If(Environment.GetEnvironmentVariable("COSMOSDB_ENDPOINT"), "https://127.0.0.1:8081/")
    Public Shared ReadOnly Key As String = If(Environment.GetEnvironmentVariable("COSMOSDB_KEY"), "c3RhbmQtaW4tY29zbW9zLWRiLW1hc3Rlci1rZXktZm9yLXRlc3Rz")
    Public Const TaskDefinition As String = "test.Task"

    Public ReadOnly Connector As CosmosDBMaster
    Public ReadOnly Customers As CustomerDB
    Public ReadOnly Service As ServiceDB
    Public ReadOnly SaveBeforeSignIn As SaveResult
    Public ReadOnly UserID As String = "user-" & Guid.NewGuid().ToString("N")

    Public Sub New()
        CosmosDBFactoryBase.ConnectionSetting.EnableEndpointDiscovery = False
        Connector = New CosmosDBMaster(Endpoint, Key) With {
            .HttpHandler = New HttpClientHandler() With {.ServerCertificateCustomValidationCallback = Function(m, c, ch, e) True}}
        Dim database = "todo.service-" & Guid.NewGuid().ToString("N")
        Connector.ServeClientAsync().Result.CreateDatabaseIfNotExistsAsync(New Microsoft.Azure.Documents.Database With {.Id = database}).Wait()
        Customers = New CustomerDB(New CustomerDB.Config With {.Connector = Connector, .DatabaseName = database, .CollectionName = "todo-data"}, NoCache.Singleton, New Messenger())
        Assert.True(Customers.CreateNewAsync().Result)
        ' As 017 builds it: no messenger.
        Service = New ServiceDB(New ServiceDB.Config With {.Connector = Connector, .DatabaseName = database}, NoCache.Singleton, Nothing)
        Assert.True(Service.CreateNewAsync().Result)

        SaveBeforeSignIn = Customers.SaveAsync(Record(NewID(), New JObject())).Result
        CosmosDBBase.SignIn("test-accesspoint", UserID, "test-client")
    End Sub

    Public Shared Function NewID() As String
        Return Guid.NewGuid().ToString()
    End Function

    ''' <summary>
    ''' A record of the customer collection: fields hold their value under "_v".
    ''' </summary>
    Public Shared Function Record(documentID As String, data As JObject, Optional definitionID As String = TaskDefinition) As RawJSONDocument
        Dim r As New RawJSONDocument()
        r.SetDoc(New DocumentInfo(New DatabaseObjectIdentity With {.DocumentID = documentID, .DefinitionID = definitionID}, data) With {
                 .Info = New MetaInformationBase With {.DocumentID = documentID, .DefinitionID = definitionID, .Classes = New List(Of String)}})
        Return r
    End Function

    Public Shared Function Fields(ParamArray nameValues() As Object) As JObject
        Dim o As New JObject()
        For i = 0 To nameValues.Length - 1 Step 2
            o.Add(CStr(nameValues(i)), New JObject(New JProperty("_v", JToken.FromObject(nameValues(i + 1)))))
        Next
        Return o
    End Function

    ''' <summary>
    ''' Saves a record and asserts the save went through.
    ''' </summary>
    Public Async Function SaveAsync(documentID As String, data As JObject, Optional definitionID As String = TaskDefinition) As Task(Of SaveResult)
        Dim r = Await Customers.SaveAsync(Record(documentID, data, definitionID))
        Assert.True(r.Success, r.LastException?.ToString())
        Return r
    End Function

    Public Shared Async Function WaitUntil(condition As Func(Of Boolean), Optional seconds As Integer = 20) As Task(Of Boolean)
        Dim deadline = Date.Now.AddSeconds(seconds)
        While Not condition() AndAlso Date.Now < deadline
            Await Task.Delay(100)
        End While
        Return condition()
    End Function
End Class

<CollectionDefinition("store")>
Public Class StoreCollection
    Implements ICollectionFixture(Of StoreFixture)
End Class
