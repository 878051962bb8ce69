Imports Microsoft.Azure.Documents.Client
Imports Microsoft.Azure.Documents.Linq
Imports pelnevio.Common.Logging
Imports pelnevio.ThirdParty.CSharp

''' <summary>
''' Runs one SQL query page by page and hands every result to a receiver, in chunks of
''' Settings.Parallelism; after each page the receiver gets the metrics so far, and once more with
''' Done set when the query is finished.
''' </summary>
Public Class SqlQueryBalancerNew(Of T)
    Implements IDisposable

    Public Interface IQueryBalancerReciever
        Function RecieveResult(item As T) As Task(Of Boolean)
        Sub RecieveUpdate(metrics As BalancerMetrics)
    End Interface

    Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger())

    Private ReadOnly _Connector As ICosmosDBConnector
    Private ReadOnly _SQL As String
    Private ReadOnly _CollectionUri As Uri
    Private ReadOnly _Receiver As IQueryBalancerReciever
    Private ReadOnly _Settings As BalancerSettings
    Private _Disposed As Boolean = False

    Public Sub New(connector As ICosmosDBConnector, sql As String, collectionUri As Uri, receiver As IQueryBalancerReciever, settings As BalancerSettings)
        _Connector = connector
        _SQL = sql
        _CollectionUri = collectionUri
        _Receiver = receiver
        _Settings = settings
    End Sub

    Public ReadOnly Property Settings As BalancerSettings
        Get
            If _Settings Is Nothing Then Return BalancerSettings.DefaultSettings
            Return _Settings
        End Get
    End Property

    ''' <summary>
    ''' Runs the query to its end and returns the number of results handed to the receiver.
    ''' </summary>
    Public Async Function Execute() As Task(Of Long)
        Dim sw = Stopwatch.StartNew()
        Dim metrics As New BalancerMetrics()
        Dim pages As Integer = 0
        Dim totalRU As Double = 0
        Dim client = Await _Connector.ServeClientAsync()
        Dim query As IDocumentQuery(Of T) = client.CreateDocumentQuery(Of T)(_CollectionUri, _SQL, New FeedOptions() With {.EnableCrossPartitionQuery = True}).AsDocumentQuery()
        Dim handler As New RequestHandlerBase(Of FeedResponse(Of T), Exception)($"Fetching next batch of Query {_SQL} failed repeatedly")

        While query.HasMoreResults AndAlso Not _Disposed
            Dim feed = Await handler.TryThisAsync(Function() query.ExecuteNextAsync(Of T)(), 4)
            For Each chunk In feed.Partition(Settings.Parallelism)
                Await Task.WhenAll(chunk.Select(Function(item) _Receiver.RecieveResult(item)))
                metrics.ItemCount += chunk.Count
            Next
            pages += 1
            totalRU += feed.RequestCharge
            If Settings.WithMetrics Then
                metrics.ElapsedTime = sw.ElapsedMilliseconds
                metrics.MaxRU = Math.Max(metrics.MaxRU, feed.RequestCharge)
                metrics.AverageRU = totalRU / pages
            End If
            _Receiver.RecieveUpdate(metrics)
        End While

        Dim final As New BalancerMetrics() With {
            .ItemCount = metrics.ItemCount,
            .ElapsedTime = sw.ElapsedMilliseconds,
            .AverageRU = metrics.AverageRU,
            .MaxRU = metrics.MaxRU,
            .Done = True}
        If final.ItemCount > 0 Then log.Debug(final.ToString, Nothing)
        _Receiver.RecieveUpdate(final)
        Return final.ItemCount
    End Function

    ''' <summary>
    ''' Runs the query to its end; the results go to the receiver.
    ''' </summary>
    Public Function GetResults() As Task
        Return Execute()
    End Function

    ''' <summary>
    ''' Stops fetching further pages; a page being handed on is finished first.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _Disposed = True
    End Sub
End Class
