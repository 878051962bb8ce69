Imports Microsoft.Azure.Documents
Imports Microsoft.Azure.Documents.Client
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService
Imports pelnevio.todoService.Syrenia


#Region " Cosmos-specific stuff "

Partial Public Class CosmosDBAccessProvider : Inherits UniqueModelBase

    ''' <summary>
    ''' The balancer gets the shared connector, the query generator and the collection URI, and
    ''' GetValuesAsync gathers every value into one list that is returned to the caller.
    ''' </summary>
    Public Async Function ListValues(Of TValue)(Sql As IQueryGenerator, Collection As String, Optional crossPartition As Boolean = True) As Task(Of List(Of TValue))
        Dim manager As New SqlQueryBalancer(Of TValue)(Config.Connector, Sql, CollectionUri(Collection))
        Return Await manager.GetValuesAsync()
    End Function

    Public Async Function ExecuteSQLQueryAsync(Of T)(collection As String, query As IQueryGenerator, callback As SqlQueryBalancer(Of T).CallbackActionAsync, Optional metricsCallback As Action(Of BalancerMetrics) = Nothing _
                                              , Optional settings As BalancerSettings = Nothing) As Task(Of Long)

        ' When settings is Nothing, Nothing is passed on; the skipped argument takes the default
        ' of that constructor parameter.
        Dim manager As New SqlQueryBalancer(Of T)(Config.Connector, query, CollectionUri(collection),, settings)
        ' Execute runs the query with the callback, and its Long result is returned to the caller
        ' unchanged.
        Dim retval = Await manager.Execute(callback)
        ' Metrics are reported only when Execute completes without throwing.
        metricsCallback?.Invoke(manager.Metrics)

        Return retval

    End Function


    Public Async Function RunSQLQueryAsync(Of T)(collection As String, query As IQueryGenerator, Optional settings As BalancerSettings = Nothing) As Task(Of CustomQueryResultBase(Of T))


        ' Unlike ExecuteSQLQueryAsync, this method does not throw on failure; the result object
        ' reports it through Success and ExceptionThrown, so callers must check Success.
        Dim retval As New CustomQueryResultBase(Of T)()
        Try
            ' An exception from building the balancer is caught the same way as one from the query
            ' itself.
            Dim manager As New SqlQueryBalancer(Of T)(Config.Connector, query, CollectionUri(collection),, settings)
            Dim results As List(Of T) = Await manager.GetValuesAsync
            retval.RawResults = results
            ' Count mirrors the list length, so a query that yields 3 values gives Count 3.
            retval.Count = results.Count
            retval.Success = True
            ' ElapsedTime is read from the balancer's metrics only after all values have been
            ' gathered.
            retval.ExecutionTime = manager.Metrics.ElapsedTime
        Catch ex As Exception
            retval.Success = False
            retval.ExceptionThrown = ex
        End Try

        Return retval

    End Function


    Public Async Function Collections() As Task(Of IEnumerable(Of String))

        Dim retval As New List(Of String)

        Dim client = Await Config.Connector.ServeClientAsync()

        ' Builds the feed address "dbs/<database>/colls/" from the configured database name.
        Dim options As New FeedOptions()
        ' Pages are read until the service returns no continuation token; each request resumes
        ' from the token of the previous page.
        Do
            Dim result = Await client.ReadDocumentCollectionFeedAsync(UriFactory.CreateDatabaseUri(Config.DatabaseName).ToString() + "/" + "colls" + "/", options)

            For Each item In result

                ' Only collection ids are kept; a database with no collections gives an empty list.
                retval.Add(item.Id)

            Next
            options.RequestContinuation = result.ResponseContinuation
        Loop While Not String.IsNullOrEmpty(options.RequestContinuation)

        Return retval

    End Function


    Public Async Function GetItemAsync(id As String, collection As String, pk As String) As Task(Of Document)

        Dim obj As Document
        Dim client = Await Config.Connector.ServeClientAsync()
        ' A point read needs both the id and the partition key; a missing document surfaces as the
        ' SDK's exception, not Nothing.
        Dim response = Await client.ReadDocumentAsync(UriFactory.CreateDocumentUri(Config.DatabaseName, collection, id), GetRequestOptions(pk))
        Dim ru As Double = response.RequestCharge
        obj = response.Resource

        Return obj

    End Function


    ''' <summary>
    ''' This is the same point read as the untyped overload, but the caller chooses the type the
    ''' stored document is read as.
    ''' </summary>
    Public Async Function GetItemAsync(Of T)(id As String, collection As String, pk As String) As Task(Of T)

        Dim obj As T
        Dim client = Await Config.Connector.ServeClientAsync()
        Dim response = Await client.ReadDocumentAsync(Of T)(UriFactory.CreateDocumentUri(Config.DatabaseName, collection, id), GetRequestOptions(pk))
        ' The response deserializes the stored document into T.
        obj = response.Document

        Return obj

    End Function


End Class
#End Region
