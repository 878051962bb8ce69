' Part of a Cosmos DB data-access class that keeps the configuration, database logger and local
' document cache supplied at construction, and builds collection and document URIs from the
' configured database name. Partition-key request and feed options are built only outside legacy
' mode. Queries run either through balancer objects built on Config.Connector, or through feed
' methods that page a cross-partition query with HasMoreResults and ExecuteNextAsync. Nested types
' hold query results, expiring permission tokens, named unique-ID documents and attachment
' metadata. DocInfoFromDocument turns a raw document into a DocumentInfo from its _DAT and _INF
' properties.
Imports pelnevio.Common.Utilities.DBItemMessages
Imports pelnevio.Common.Utilities.Interfaces
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Syrenia
Imports Newtonsoft.Json
Imports CosmosDBResources
Imports Microsoft.Azure.Documents
Imports Microsoft.Azure.Documents.Client
Imports Microsoft.Azure.Documents.Linq
Imports Newtonsoft.Json.Linq

Partial Public Class CosmosDBAccessProvider
    Inherits UniqueModelBase

    Private Config As CosmosDBConfigBase
    Private _DBLogger As IDatabaseLogger
    Private _LocalDocumentCache As IOfflineCache(Of String)
    Private _PermissionCacheCollection As String = "service.data"

    Private Shared ReadOnly log As New pelnevio.Common.Logging.LogService(NLog.LogManager.GetCurrentClassLogger)

    ''' <summary>
    ''' A missing logger is replaced by DbNonLogger, so _DBLogger is not Nothing after construction.
    ''' The configuration and cache are stored as given, without checks.
    ''' </summary>
    Public Sub New(configuration As CosmosDBConfigBase, localCache As IOfflineCache(Of String), Optional logger As IDatabaseLogger = Nothing)
        If logger Is Nothing Then
            _DBLogger = New DbNonLogger()
        Else
            _DBLogger = logger
        End If
        Config = configuration
        _LocalDocumentCache = localCache
    End Sub

    Public ReadOnly Property LocalDocumentCache As IOfflineCache(Of String)
        Get
            Return _LocalDocumentCache
        End Get
    End Property

    Public ReadOnly Property RequestDelay As Integer
        Get
            Return Config.RequestDelay
        End Get
    End Property

    ''' <summary>
    ''' The generator's query text is read once, here. The balancer gets the connector, that text,
    ''' the collection URI and the receiver, and the returned Long comes from its Execute.
    ''' </summary>
    Public Function ExecuteSQLQueryAsyncNew(Of T)(collection As String, query As IQueryGenerator, receiver As SqlQueryBalancerNew(Of T).IQueryBalancerReciever) As Task(Of Long)
        Dim balancer = New SqlQueryBalancerNew(Of T)(Config.Connector, query.GetQuery, CollectionUri(collection), receiver, Nothing)
        Return balancer.Execute
    End Function

    Private Function CollectionUri(collection As String) As Uri
        Return UriFactory.CreateDocumentCollectionUri(Config.DatabaseName, collection)
    End Function

    Private Function DocumentUri(collection As String, documentID As String) As Uri
        Return UriFactory.CreateDocumentUri(Config.DatabaseName, collection, documentID)
    End Function

    Public Shared Function DocInfoFromDocument(doc As Document) As DocumentInfo
        Dim DocID = doc.GetPropertyValue(Of String)("id")
        ' The "id" property wins. DatabaseID is used only when "id" is missing or empty. For
        ' example, a document with id "" and DatabaseID "abc" yields DatabaseID "abc".
        If DocID Is Nothing OrElse DocID = "" Then DocID = doc.GetPropertyValue(Of String)("DatabaseID")

        Return New DocumentInfo With {.Data = doc.GetPropertyValue(Of Newtonsoft.Json.Linq.JObject)("_DAT"),
                                      .Info = doc.GetPropertyValue(Of Utilities.Json.MetaInformation)("_INF"),
                                      .DatabaseID = DocID
                                      }
    End Function

    ''' <summary>
    ''' Returns Nothing in legacy mode, so the request carries no partition key. Otherwise the key
    ''' is pk. GetFeedOptions follows the same rule for feeds.
    ''' </summary>
    Private Function GetRequestOptions(pk As String) As RequestOptions
        Dim ro As RequestOptions = Nothing
        If Not Config.LegacyMode Then
            ro = New RequestOptions With {.PartitionKey = New PartitionKey(pk)}
        End If
        Return ro
    End Function

    Private Function GetFeedOptions(pk As String) As FeedOptions
        Dim fo As FeedOptions = Nothing
        If Not Config.LegacyMode Then
            fo = New FeedOptions With {.PartitionKey = New PartitionKey(pk)}
        End If
        Return fo
    End Function


    ''' <summary>
    ''' One shared instance with cross-partition querying enabled, used by RawDocumentFeed for every
    ''' provider instance.
    ''' </summary>
    Private Shared _CPFeedOptions As New FeedOptions() With {.EnableCrossPartitionQuery = True}

    ''' <summary>
    ''' Unlike ExecuteSQLQueryAsyncNew, this passes the query generator itself rather than its text.
    ''' callBack and settings may be Nothing.
    ''' </summary>
    Public Function GetBalancer(Of T)(query As IQueryGenerator, collection As String, Optional callBack As Action(Of BalancerMessage) = Nothing, Optional settings As BalancerSettings = Nothing) As SqlQueryBalancer(Of T)
        Return New SqlQueryBalancer(Of T)(Config.Connector, query, CollectionUri(collection), callBack, settings)
    End Function

    Private Class BulkDeleteProcedureResponse
        Public deleted As Long
        Public continuation As Boolean
    End Class

    Public Class CustomQueryResultBase(Of T)
        Public Property Count() As Long
        Public Property RawResults As IEnumerable(Of T)
        Public Property ExecutionTime As Long
        Public Property Success As Boolean = False
        Public Property ExceptionThrown As Exception

        Private _StringResult As String = ""
        ''' <summary>
        ''' Built lazily: an empty backing value means not yet built. On success it is RawResults as
        ''' an indented JSON array; otherwise it is the text of ExceptionThrown. Once built, the
        ''' value is cached, so later changes to RawResults are not reflected unless the property is
        ''' set to "" again.
        ''' </summary>
        Public Property StringResult As String
            Get
                If _StringResult = "" Then
                    If Success Then
                        _StringResult = JArray.FromObject(RawResults).ToString(Newtonsoft.Json.Formatting.Indented)
                    Else
                        _StringResult = ExceptionThrown.ToString()
                    End If
                End If
                Return _StringResult
            End Get
            Set(value As String)
                _StringResult = value
            End Set
        End Property

    End Class

    Public Class CustomQueryResult
        Inherits CustomQueryResultBase(Of Object)
    End Class

    Public Class DocumentQueryResult
        Inherits CustomQueryResultBase(Of Document)
    End Class

    Public Class IdentityQueryResult
        Inherits CustomQueryResultBase(Of Utilities.DatabaseObjectIdentity)
    End Class

    Public Class PermissionToken
        Inherits CosmosDBSaveableObjectBase

        Private Const ThresholdInMinutes As Int32 = 5

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Copies only Token, Expires and UserID from the earlier token.
        ''' </summary>
        Public Sub New(previousToken As PermissionToken)
            With previousToken
                Token = .Token
                Expires = .Expires
                UserID = .UserID
            End With

        End Sub

        Public Sub New(tokenUserID As String, dbToken As String, expiresIn As TimeSpan)
            Token = dbToken
            UserID = tokenUserID
            ' Expires is an absolute time in whole seconds: the current UTC seconds from Helpers
            ' plus the lifetime, with CInt rounding the sum. For example, 1,000,000 plus one hour
            ' gives 1,003,600.
            Expires = CInt(Helpers.CurrentUTCSeconds + expiresIn.TotalSeconds())
        End Sub

        Public Function IsStillValid() As Boolean
            ' Treats the token as expired five minutes early. With Expires 1,003,600 and now at
            ' 1,003,400, now plus 300 is 1,003,700, and 1,003,600 minus 1,003,700 is -100, so the
            ' result is False. The default Expires of -1 is never valid.
            Return (Expires - Convert.ToInt32((DateTime.UtcNow.AddMinutes(ThresholdInMinutes).Subtract(Helpers._BeginningOfTime).TotalSeconds))) > 0
        End Function

        Public Property Token As String
        Public Property UserID As String
        Public Property Expires As Int32 = -1


        ''' <summary>
        ''' Tokens are partitioned by their user ID.
        ''' </summary>
        Public Overrides Function _GetPartitionKey() As String
            Return UserID
        End Function
    End Class

    <Serializable()>
    Private Class UnknownResponseException
        Inherits Exception

        Public Sub New()
        End Sub

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(message As String, innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

        Protected Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub
    End Class


    Public Class CosmosIncrementalUniqID(Of T)
        Inherits CosmosDBSaveableObjectBase
        Public Property UID As T
        Private _Name As String

        ''' <summary>
        ''' The document id is derived from the name, while the partition key is the bare name. For
        ''' example, "orders" gives id "collection_uid_orders" in partition "orders".
        ''' </summary>
        Public Sub New(name As String)
            _Name = name
            id = GetID(name)
        End Sub

        Public Shared Function GetID(name As String) As String
            Return "collection_uid_" + name
        End Function

        Public Overrides Function _GetPartitionKey() As String
            Return _Name
        End Function
    End Class


    Public Class AttachmentBase
        Implements IUniqueModel

        ''' <summary>
        ''' The first three properties are copied inside Try blocks and fall back to "nofilename",
        ''' "" or Nothing. Id, MediaLink and ContentType are copied without a guard. If
        ''' sourceAttachment is Nothing, the first three fall back and the Id line then throws a
        ''' NullReferenceException.
        ''' </summary>
        Public Overridable Sub FromAttachment(sourceAttachment As AttachmentBase)
            Try
                OriginalFilename = sourceAttachment.OriginalFilename
            Catch ex As Exception
                OriginalFilename = "nofilename"
            End Try

            Try
                CheckSum = sourceAttachment.CheckSum
            Catch ex As Exception
                CheckSum = ""
            End Try

            Try
                MetaData = sourceAttachment.MetaData
            Catch ex As Exception
                MetaData = Nothing
            End Try

            Id = sourceAttachment.Id
            MediaLink = sourceAttachment.MediaLink
            ContentType = sourceAttachment.ContentType
        End Sub

        Public Property CheckSum As String
        ''' <summary>
        ''' Required.Always makes Json.NET throw when this property is missing or null while
        ''' deserializing, and when it is null while serializing.
        ''' </summary>
        <JsonProperty(Required:=Required.Always)>
        Public Property OriginalFilename As String
        Public Property MetaData As JObject
        Public Property Id As String
        Public Property MediaLink As String
        Public Property ContentType As String
        Public ReadOnly Property UniqueModelKey As String Implements IUniqueModel.UniqueModelKey
            Get
                Return Id
            End Get
        End Property
    End Class


    ''' <summary>
    ''' Reads every page of a cross-partition query and passes each document's id and JSON text to
    ''' the callback. The result list has one wrapper per document, in feed order.
    ''' </summary>
    Public Async Function RawDocumentFeed(Of TResult)(ByVal collection As String,
                                      ByVal callback As RawJSONProcessorAsync(Of TResult),
                                      Optional ByVal query As String = "SELECT * FROM c") As Task(Of List(Of ExceptionWrapper(Of TResult)))
        Dim rlist As New List(Of ExceptionWrapper(Of TResult))
        Dim client = Await Config.Connector.ServeClientAsync()

        With client
            Dim documentQuery = .CreateDocumentQuery(Of Document)(
                CollectionUri(collection),
                query,
                _CPFeedOptions).AsDocumentQuery()

            Dim docEnum As IEnumerator(Of Document)
            ' Each ExecuteNextAsync call fetches one page of results, and HasMoreResults turns
            ' False after the last page.
            While documentQuery.HasMoreResults
                Dim batch As FeedResponse(Of Document) = Await documentQuery.ExecuteNextAsync(Of Document)()

                docEnum = batch.GetEnumerator
                While docEnum.MoveNext
                    Dim doc = docEnum.Current
                    Dim res As New ExceptionWrapper(Of TResult)
                    ' A callback failure is logged and stored in that document's wrapper, and
                    ' processing continues with the next document. Errors from the query itself
                    ' are not caught here and end the whole call.
                    Try
                        Dim ret = Await callback(doc.Id, doc.ToString)
                        res.Result = ret

                    Catch ex As Exception
                        log.Warn(ex, "Exception while processing Document Feed")
                        res.Exception = ex
                    End Try
                    rlist.Add(res)
                End While
            End While
        End With

        Return rlist
    End Function


    ''' <summary>
    ''' Pages through every result of a cross-partition query, deserializing each item directly as
    ''' T, and holds all of them in memory before returning.
    ''' </summary>
    Public Async Function RawFeed(Of T)(ByVal collection As String,
                                      ByVal query As String) As Task(Of List(Of T))
        Dim rlist As New List(Of T)
        Try
            Dim client = Await Config.Connector.ServeClientAsync()

            With client
                Dim documentQuery = .CreateDocumentQuery(Of T)(
                    CollectionUri(collection),
                    query,
                    New FeedOptions() With {.EnableCrossPartitionQuery = True}).AsDocumentQuery()

                While documentQuery.HasMoreResults
                    Dim batch As FeedResponse(Of T) = Await documentQuery.ExecuteNextAsync(Of T)()

                    For Each d In batch
                        rlist.Add(d)
                    Next
                End While
            End With
        Catch ex As Exception
            ' Errors are logged and then rethrown, so items read before the failure are never
            ' returned as if they were the complete result.
            log.Error(ex, "While procession RawFeed", Nothing)
            Throw
        End Try

        Return rlist
    End Function


End Class
