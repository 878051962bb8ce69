' Runs a generated SQL query against a Cosmos DB collection, pages through the results and hands
' each item to an async callback, reporting progress as BalancerMessages. Execute picks one of two
' paging loops based on the query text; both fetch pages through a FeedResponseHandler and pass
' each page to ExecuteCallbacks. ExecuteCallbacks runs the callbacks in groups sized by
' Settings.Parallelism and reports each finished group. When metrics are on, the stopwatch started
' in Execute is stopped after every page, so Metrics describes the most recent page.
' GetValuesAsync collects every item into a list by using Execute with an appending callback.
Imports pelnevio.todoService
Imports GalaSoft.MvvmLight.Messaging
Imports pelnevio.Common.Logging
Imports Microsoft.Azure.Documents.Linq
Imports Microsoft.Azure.Documents
Imports Microsoft.Azure.Documents.Client
Imports pelnevio.Common.Utilities
Imports System.Net.Http
Imports pelnevio.ThirdParty.CSharp
Public Class SqlQueryBalancer(Of TValue)
    ''' <summary>
    ''' Signature of the optional Tracer that receives the query text before each execution.
    ''' </summary>
    Delegate Sub DatabaseTracerDelegate(ByVal msg As String)

    Private _FirstRequestTime As DateTime = DateTime.MinValue
    Private _PreviousRequestTime As DateTime = DateTime.MinValue
    Private _AccumulatedRU As Double = 0.0
    Private _Connector As ICosmosDBConnector
    Private _SQLQuery As pelnevio.todoService.Syrenia.IQueryGenerator
    Private _CollectionUri As Uri
    Private _CountFeedback As Action(Of BalancerMessage)
    Private _Messenger As IMessenger
    Public ReadOnly Property ID As Guid
        Get
            Return _ID
        End Get
    End Property
    Public Property Messenger As IMessenger
        Get
            ' With no messenger assigned, the shared default MVVM Light messenger is used.
            If _Messenger Is Nothing Then Return GalaSoft.MvvmLight.Messaging.Messenger.Default
            Return _Messenger
        End Get
        Set(value As IMessenger)
            _Messenger = value
        End Set
    End Property

    Public Sub New(Connector As ICosmosDBConnector, generator As pelnevio.todoService.Syrenia.IQueryGenerator, CollectionUri As Uri, Optional countFeedback As Action(Of BalancerMessage) = Nothing,
                   Optional settings As BalancerSettings = Nothing)
        _Connector = Connector
        _SQLQuery = generator
        _CollectionUri = CollectionUri
        _FirstRequestTime = DateTime.Now
        _PreviousRequestTime = _FirstRequestTime
        _Settings = settings
        ' The default feedback sends each message on Messenger with this instance's ID as the
        ' token, so listeners can subscribe to one balancer; ID is read when the lambda runs, so
        ' assigning _ID afterwards is fine.
        If countFeedback Is Nothing Then countFeedback = Sub(m As BalancerMessage)
                                                             Messenger.Send(Of BalancerMessage)(m, ID)
                                                         End Sub
        _CountFeedback = countFeedback
        _ID = Guid.NewGuid
    End Sub

    Private _ID As Guid
    Private _Tracer As DatabaseTracerDelegate

    Public Property Tracer As DatabaseTracerDelegate
        Get
            Return _Tracer
        End Get
        Set(value As DatabaseTracerDelegate)
            _Tracer = Value
        End Set
    End Property

    ''' <summary>
    ''' Exceptions thrown by the tracer are swallowed so tracing cannot interrupt a query.
    ''' </summary>
    Private Sub Trace(message As String)
        If Tracer Is Nothing Then Return
        Try
            Tracer.Invoke(message)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Binds the generic request handler to Cosmos feed pages for this TValue.
    ''' </summary>
    Private Class FeedResponseHandler
        Inherits RequestHandlerBase(Of FeedResponse(Of TValue), Exception)
        Public Sub New(msg As String)
            MyBase.New(msg)
        End Sub
    End Class

    Delegate Function CallbackActionAsync(item As TValue) As Task

    Private Function GetQuery(Client As DocumentClient, FO As FeedOptions) As IDocumentQuery(Of TValue)
        ' The query text is read from the generator on every call, so each page request uses its
        ' current output.
        Return DirectCast(Client.CreateDocumentQuery(Of TValue)(_CollectionUri, _SQLQuery.GetQuery(), FO).AsQueryable(), IDocumentQuery(Of TValue))
    End Function

    Private Async Function ExecuteCallbacks(items As IEnumerable(Of TValue), callback As CallbackActionAsync) As Task(Of Integer)
        Dim i As Integer = 0

        ' Callbacks are grouped by Partition using Settings.Parallelism; each group is awaited in
        ' full before its size is reported and added to the total.
        For Each lst In items.Select(Of Task)(Function(Item As TValue) callback(Item)).Partition(Settings.Parallelism)
            Await Task.WhenAll(lst)
            _CountFeedback(BalancerMessage.ReportDone(lst.Count, Messenger, ID))
            i += lst.Count
        Next
        LogTime("Callbacks executed after")
        StopMeasuring(i)
        Return i
    End Function

    Public Async Function GetValuesAsync() As Task(Of List(Of TValue))
        Dim lst As New List(Of TValue)
        ' Passing True makes every append finish before the list is returned.
        Dim r As Long = Await Execute(Function(i As TValue) lst.AddToAsync(i), True)
        Return lst
    End Function

    Public Async Function Execute(ByVal callbackAsync As CallbackActionAsync, Optional awaitCallback As Boolean = False) As Task(Of Long)
        StartMeasuring()
        Dim conn = Await _Connector.ServeClientAsync
        ' The match is on the uppercased text with surrounding spaces, so "select top 5 * from c"
        ' becomes "SELECT TOP 5 * FROM C" and contains " TOP ", taking the path without explicit
        ' continuation tokens.
        If _SQLQuery.GetQuery().ToUpper.ContainsAny(" ORDER BY ", " TOP ", " DISTINCT ") Then
            Trace("Getting WITHOUT Continuation:" & _SQLQuery.GetQuery())
            Return Await GetWithoutContinuation(conn, New FeedResponseHandler($"Fetching next batch of Query {_SQLQuery.GetQuery} WITH ContinuationToken failed repeatedly"), callbackAsync, awaitCallback)
        Else
            Trace("Getting WITH Continuation:" & _SQLQuery.GetQuery())
            Return Await GetWithContinuation(conn, New FeedResponseHandler($"Fetching next batch of Query {_SQLQuery.GetQuery} WITHOUT ContinuationToken failed repeatedly"), callbackAsync, awaitCallback)
        End If
    End Function


    Private Async Function GetWithContinuation(Client As DocumentClient, handler As FeedResponseHandler, callback As CallbackActionAsync, awaitCallback As Boolean) As Task(Of Long)
        Dim count As Long = 0
        Dim continuation As String = ""
        Do
            ' Each pass builds a fresh query from the last token; the empty starting token begins
            ' at the first page, and MaxItemCount -1 lets the service choose the page size.
            Dim query As IDocumentQuery(Of TValue) = GetQuery(Client, New FeedOptions() With {.EnableCrossPartitionQuery = True, .MaxItemCount = -1, .RequestContinuation = continuation})

            Dim feed = Await handler.TryThisAsync(Function() As Task(Of FeedResponse(Of TValue))
                                                      Return query.ExecuteNextAsync(Of TValue)()
                                                  End Function, 4)
            LogTime("Batch fetched after")
            Dim c As Integer = feed.Count
            If c > 0 Then
                If awaitCallback Then
                    Await ExecuteCallbacks(feed, callback)
                Else
                    ' Without awaitCallback the callbacks are started but not awaited, so the next
                    ' page is fetched while they run and the returned count is items fetched, not
                    ' items processed.
                    Dim exec = ExecuteCallbacks(feed, callback)
                End If
            End If
            count += c

            continuation = feed.ResponseContinuation
            ' In VB a Nothing token also compares equal to "", so a missing token ends paging as
            ' well.
            If continuation = "" Then Exit Do
        Loop
        Return count
    End Function


    Private Async Function GetWithoutContinuation(Client As DocumentClient, handler As FeedResponseHandler, callback As CallbackActionAsync, awaitCallback As Boolean) As Task(Of Long)
        Dim count As Long = 0
        Dim query = GetQuery(Client, New FeedOptions() With {.EnableCrossPartitionQuery = True})
        Do While query.HasMoreResults
            Dim feed = Await handler.TryThisAsync(Function() As Task(Of FeedResponse(Of TValue))
                                                      Return query.ExecuteNextAsync(Of TValue)()
                                                  End Function, 4)
            ' Here callbacks are always awaited whatever awaitCallback says, and the count comes
            ' from the callbacks executed.
            Dim c As Integer = Await ExecuteCallbacks(feed, callback)

            count += c
        Loop
        Return count
    End Function

    Private _Settings As BalancerSettings

    Public ReadOnly Property Settings As BalancerSettings
        Get
            ' Without explicit settings the shared defaults are used.
            If _Settings Is Nothing Then Return BalancerSettings.DefaultSettings
            Return _Settings
        End Get
    End Property

    Private _SW As Stopwatch

    Private Sub StartMeasuring()
        If Not Settings.WithMetrics Then Return
        _SW = New Stopwatch()
        _SW.Start()
    End Sub

    Private Sub StopMeasuring(itemcount As Long)
        If Not Settings.WithMetrics Then Return
        _SW.Stop()

        ' RU figures are set to zero; only elapsed time and item count are measured.
        _Metrics = New BalancerMetrics() With {
            .ElapsedTime = _SW.ElapsedMilliseconds,
            .ItemCount = itemcount,
            .AverageRU = 0.0, .MaxRU = 0.0}
        ' Empty pages are not logged.
        If _Metrics.ItemCount > 0 Then log.Debug(_Metrics.ToString, Nothing)
    End Sub

    Private Sub LogTime(message As String)
        If Settings.WithMetrics Then Return
    End Sub

    Dim _Metrics As BalancerMetrics
    Public ReadOnly Property Metrics As BalancerMetrics
        Get
            ' Reading Metrics before any measurement yields an empty metrics object rather than
            ' Nothing.
            If _Metrics Is Nothing Then _Metrics = New BalancerMetrics()
            Return _Metrics
        End Get
    End Property

    Shared ReadOnly log As LogService = New LogService(NLog.LogManager.GetCurrentClassLogger())
End Class
