Imports System.Net.Http
Imports Microsoft.Azure.Documents.Client

''' <summary>
''' The Cosmos DB stand-in (stubs/cosmosdb, started by .ci/run) as the tests reach it: endpoint and key
''' are settings (COSMOSDB_ENDPOINT, COSMOSDB_KEY) pointing at this machine; its self-signed certificate
''' is accepted by the test's HttpHandler. One todo collection is made per test run.
''' </summary>
Public Class StandIn
    Public Shared ReadOnly Endpoint As String = If(Environment.GetEnvironmentVariable("COSMOSDB_ENDPOINT"), "https://127.0.0.1:8081/")
    Public Shared ReadOnly Key As String = If(Environment.GetEnvironmentVariable("COSMOSDB_KEY"), "c3RhbmQtaW4tY29zbW9zLWRiLW1hc3Rlci1rZXktZm9yLXRlc3Rz")

    Public ReadOnly Connector As CosmosDBMaster
    Public ReadOnly Provider As CosmosDBAccessProvider
    Public ReadOnly Collection As String = "todo-" & Guid.NewGuid().ToString("N")
    Public ReadOnly Created As Boolean

    Private Class Config
        Inherits CosmosDBConfigBase
    End Class

    Public Shared Function AcceptStandInCertificate() As HttpMessageHandler
        Return New HttpClientHandler() With {.ServerCertificateCustomValidationCallback = Function(m, c, ch, e) True}
    End Function

    Public Sub New()
        CosmosDBFactoryBase.ConnectionSetting.EnableEndpointDiscovery = False
        Connector = New CosmosDBMaster(Endpoint, Key) With {.HttpHandler = AcceptStandInCertificate()}
        Provider = New CosmosDBAccessProvider(New Config With {.Connector = Connector}, Nothing)
        Created = Provider.CreateTodoCollection(Collection).Result
        Provider.CreateTodoCollection("service.data").Wait()
    End Sub

    Public Function Client() As DocumentClient
        Return Connector.ServeClientAsync().Result
    End Function
End Class
