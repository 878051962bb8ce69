' A view model for querying a Cosmos DB collection through its CosmosDBAccessProvider target,
' which can also bulk-delete documents and back up a whole collection to files. RunQueryExecuteNew
' resets the shared bags and counters and starts the query with this object as the receiver. Each
' returned document is converted on a worker thread into a ViewServiceObject and its raw JSON, and
' RecieveUpdate hands them to QueryResults and QueryResult once the balancer reports it is done.
' QueryObjectsExecute produces the id/partition-key JSON that BulkDeleteExecute later reads back
' from DeleteIDSText.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Xml.Serialization
Imports GalaSoft.MvvmLight.CommandWpf
Imports Microsoft.Azure.Documents
Imports Newtonsoft.Json
Imports pelnevio.Common.DBAccess
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.Utilities.InteractionChoices
Imports pelnevio.Common.WPFControls
Imports pelnevio.todoService
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Syrenia
Imports pelnevio.todoService.ViewModel

Namespace ViewModel
Public Class ViewCosmosDB : Inherits ConfirmableViewModelBase(Of CosmosDBAccessProvider)
    Implements SqlQueryBalancerNew(Of Document).IQueryBalancerReciever

    Public Sub New(modelObject As CosmosDBAccessProvider, displayContext As WorkspaceContext, desc As ViewModelDescriptorBase)
        MyBase.New(modelObject, displayContext, desc)
    End Sub

    Private _Collection As String
    Public Property Collection As String
        Get
            ' In VB an unset (Nothing) string also equals "", so the descriptor's CollectionName
            ' is cached on first read until a value is set explicitly; for example, a descriptor
            ' naming "Items" makes Collection return "Items".
            If _Collection = "" Then _Collection = CType(Me.FromDescriptor, Descriptor).CollectionName
            Return _Collection
        End Get
        Set(value As String)
            [Set]("Collection", _Collection, value, False)
        End Set
    End Property

    Public ReadOnly Property CollectionSelectionEnabled As Boolean
        Get
            ' Selection is only offered when the descriptor does not fix a collection, which in
            ' Client mode _GetModel always does.
            Return CType(Me.FromDescriptor, Descriptor).CollectionName = ""
        End Get
    End Property

    ''' <summary>
    ''' The collection names are fetched lazily and asynchronously from the target through
    ''' GetCollections.
    ''' </summary>
    Private _Collections As New AsyncValue(Of IEnumerable(Of String))(AddressOf GetCollections, Nothing, True, Nothing)
    Public ReadOnly Property Collections As AsyncValue(Of IEnumerable(Of String))
        Get
            Return _Collections
        End Get
    End Property

    Private Function GetCollections() As Task(Of IEnumerable(Of String))
        Return Target.Collections
    End Function

    Private _WhereClause As String
    ''' <summary>
    ''' Appended verbatim after "FROM c" by QueryObjectsExecute, so it must carry its own WHERE
    ''' keyword or be empty.
    ''' </summary>
    Public Property WhereClause As String
        Get
            Return _WhereClause
        End Get
        Set(value As String)
            _WhereClause = value
        End Set
    End Property

    Private _SQLText As String
    Public Property SQLText As String
        Get
            Return _SQLText
        End Get
        Set(value As String)
            _SQLText = value
        End Set
    End Property

    Private _Result As CosmosDBAccessProvider.CustomQueryResultBase(Of Object)
    Public ReadOnly Property Result As CosmosDBAccessProvider.CustomQueryResultBase(Of Object)
        Get
            Return _Result
        End Get
    End Property

    Private _Metrics As BalancerMetrics
    Public ReadOnly Property Metrics As BalancerMetrics
        Get
            Return _Metrics
        End Get
    End Property

    Private _SaveResultCommand As New RelayCommand(Of Boolean)(AddressOf SaveResultExecute, False)
    Public ReadOnly Property SaveResultCommand As RelayCommand(Of Boolean)
        Get
            Return _SaveResultCommand
        End Get
    End Property

    Private Sub SaveResultExecute(obj As Boolean)
        ' An empty path means the dialog was cancelled, so nothing is written.
        Dim path = FileEncryption.ChooseFileToSave("json Datei|*.json", "Als JSON Datei speichern", "")
        If path = "" Then Exit Sub

        IO.File.WriteAllText(path, QueryResult)
    End Sub


    Private _BulkDeleteCommand As New RelayCommand(Of Boolean)(AddressOf BulkDeleteExecute, False)
    Public ReadOnly Property BulkDeleteCommand As RelayCommand(Of Boolean)
        Get
            Return _BulkDeleteCommand
        End Get
    End Property

    ''' <summary>
    ''' Holds a JSON array of objects shaped like IDPK, normally filled by QueryObjectsExecute and
    ''' possibly edited by the user before BulkDeleteExecute parses it.
    ''' </summary>
    Private _DeleteIDSText As String
    Public Property DeleteIDSText As String
        Get
            Return _DeleteIDSText
        End Get
        Set(value As String)
            _DeleteIDSText = value
        End Set
    End Property

    Public ReadOnly Property QueryResults As IEnumerable(Of ViewServiceObject)
        Get
            Return _QueryResults
        End Get
    End Property

    Private _QueryObjectIDsCommand As New RelayCommand(AddressOf QueryObjectsExecute, False)
    Public ReadOnly Property QueryObjectIDsCommand As RelayCommand
        Get
            Return _QueryObjectIDsCommand
        End Get
    End Property

    Private _RunQueryCommand As New RelayCommand(AddressOf RunQueryExecuteNew, False)
    Public ReadOnly Property RunQueryCommand As RelayCommand
        Get
            Return _RunQueryCommand
        End Get
    End Property

    ''' <summary>
    ''' Entgegennehmen von Statusmeldungen während der Ergebnisverarbeitung
    ''' </summary>
    ''' <param name="balancerMetrics">Aktueller Stand der Verarbeitung</param>
    Public Sub RecieveUpdate(balancerMetrics As BalancerMetrics) Implements SqlQueryBalancerNew(Of Document).IQueryBalancerReciever.RecieveUpdate
        ' Results are taken before Metrics is raised, so bindings that react to the final metrics
        ' already see the filled list.
        If balancerMetrics.Done Then TakeResults()
        [Set](Function() Metrics, _Metrics, balancerMetrics)
    End Sub

    ''' <summary>
    ''' Ergebnis entgegennehmen
    ''' </summary>
    ''' <param name="item">Ergebnisdokument</param>
    Private Function ISqlQueryBalancerRecieverRecieveResult(item As Document) As Task(Of Boolean) Implements SqlQueryBalancerNew(Of Document).IQueryBalancerReciever.RecieveResult
        ' Each document is converted on the thread pool, which is why _Ref and _Docs are
        ' concurrent bags.
        Return Task.Run(Function() AddViewObjectFromDocument(item))
    End Function

    ''' <summary>
    ''' Ergebnisdokument umwandeln in Objekt und in Liste einfügen
    ''' </summary>
    ''' <param name="item">Ergebnisdokument</param>
    Private Function OnDocumentResultRecieved(item As Document) As Task
        Return Task.Run(Sub() AddViewObjectFromDocument(item))
    End Function

    ''' <summary>
    ''' Wenn Ergebnisse vollständig, in View-Liste übertragen
    ''' </summary>
    Private Sub TakeResults()
        ' Results are only published once every counted document has been added; ResultCount stays
        ' -1 until the query call returns its count, so a Done update arriving earlier publishes
        ' nothing.
        If _Ref IsNot Nothing AndAlso ResultCount = _Ref.Count Then
            WPFServiceLocator.NotifyUser("Updating", "_ToastNotification")
            [Set](Function() QueryResults, _QueryResults, New List(Of ViewServiceObject)(_Ref))
            _Ref = Nothing
            ' The raw document strings are joined into one JSON array; because ConcurrentBag is
            ' unordered, the order need not match the query order or QueryResults.
            QueryResult = $"[{String.Join(",", _Docs)}]"
        End If
    End Sub

    Private _LoadedResultsCount As Long
    Public Property LoadedResultsCount As Long
        Get
            Return _LoadedResultsCount
        End Get
        Set(value As Long)
            [Set](Function() LoadedResultsCount, _LoadedResultsCount, value)
        End Set
    End Property

    ''' <summary>
    ''' Looks up the object definition by the document's DefinitionID, wraps the document in a
    ''' ServiceObject for display and records its raw JSON for the saved result.
    ''' </summary>
    Private Function AddViewObjectFromDocument(item As Document) As Boolean
        Dim di = CosmosDBAccessProvider.DocInfoFromDocument(item)
        Dim serviceObject As New ServiceModel.ServiceObject(Common.TodoServiceLocator.ModelProvider.Definition.GetDefinitionByID(di.CurrentID.DefinitionID), Common.TodoServiceLocator.ModelProvider)
        serviceObject.SetDoc(di)
        _Docs.Add(item.ToString())
        _Ref.Add(New ViewServiceObject(serviceObject, WPFServiceLocator.ViewWorkspace.WorkspaceContext, Nothing))

        LoadedResultsCount = _Ref.Count
        Return True
    End Function

    Private Sub RecieveMetrics(obj As pelnevio.Common.DBAccess.BalancerMetrics)
        [Set](Function() Metrics, _Metrics, obj)
    End Sub

    Private _IsIndeterminate As Boolean
    Public Property IsIndeterminate As Boolean
        Get
            Return _IsIndeterminate
        End Get
        Set(value As Boolean)
            [Set](Function() IsIndeterminate, _IsIndeterminate, value)
        End Set
    End Property

    Private _ResultCount As Long
    Public Property ResultCount As Long
        Get
            Return _ResultCount
        End Get
        Set(value As Long)
            ' Once a real count replaces the -1 start value, the progress display switches from
            ' indeterminate to determinate.
            If [Set](Function() ResultCount, _ResultCount, value) Then IsIndeterminate = False
        End Set
    End Property

    ''' <summary>
    ''' On the VALUE query path items are discarded, so only the returned count and the metrics
    ''' reach the view.
    ''' </summary>
    Private Function OnResultRecieved(Of T)(item As T) As Task
        Return Task.CompletedTask
    End Function

    Private _QueryResult As String
    Public Property QueryResult As String
        Get
            Return _QueryResult
        End Get
        Set(value As String)
            _QueryResult = value
        End Set
    End Property

    Private _Path As String
    Private _BackupCommand As New RelayCommand(Of Boolean)(AddressOf DoBackup, False)
    Public ReadOnly Property BackupCommand As RelayCommand(Of Boolean)
        Get
            Return _BackupCommand
        End Get
    End Property

    Private Function SaveToFileAsync(id As String, json As String) As Task(Of Long)
        ' Each file is named after the document's partition key (_INF.PartitionKey, the path this
        ' program gives its collections) and id, so documents that share an id in different
        ' partitions get files of their own.
        Dim pk = Newtonsoft.Json.Linq.JObject.Parse(json).SelectToken("_INF.PartitionKey")
        ' _Path must already be set, which DoBackup does before starting the feed; the write is
        ' synchronous despite the Task return.
        IO.File.WriteAllText(IO.Path.Combine(_Path, $"{pk}_{id}.json"), json)
        ' The returned value is the JSON string's character count, which DoBackup sums for its
        ' message.
        Return Task.FromResult(Of Long)(json.Length)
    End Function

    ''' <summary>
    ''' Property names match the aliases pk and id in the SELECT built by QueryObjectsExecute, so
    ''' its result deserializes straight into this type.
    ''' </summary>
    Public Class IDPK
        Public Property id As String
        Public Property pk As String
    End Class


    ''' <summary>
    ''' Serialized as an XML element named CosmosDB, with the database name, collection name and
    ''' mode stored as attributes.
    ''' </summary>
    <XmlType("CosmosDB")>
    Public Class Descriptor : Inherits ViewModelDescriptorBase

        <XmlAttribute>
        Public Property DBName As String

        <XmlAttribute>
        Public Property CollectionName As String

        Public Class DeveloperDBConfig : Inherits CosmosDBConfigBase

            Public Sub New()
            End Sub

            ''' <summary>
            ''' Builds a master-mode configuration from the descriptor's database name, using the
            ''' CosmosDBMaster connector from the service locator and a request delay of 50.
            ''' </summary>
            Public Sub New(desc As Descriptor)
                Connector = TodoServiceLocator.GetService(Of CosmosDBMaster)
                DatabaseName = desc.DBName
                LegacyMode = False
                RequestDelay = 50
            End Sub
        End Class

        Public Sub New()
            MyBase.New(GetType(ViewCosmosDB))
            Me.Mode = DatabaseViewerModes.Master
        End Sub

        Public Enum DatabaseViewerModes
            Master
            Client
        End Enum

        <XmlAttribute>
        Public Property Mode As DatabaseViewerModes

        Protected Overrides Function _GetModel(context As WorkspaceContext) As Object

            ' Mode defaults to Master in the constructor; any other mode uses the customer
            ' database configuration.
            If Me.Mode = DatabaseViewerModes.Master Then

                Return New CosmosDBAccessProvider(New DeveloperDBConfig(Me), DBAccess.NoCache.Singleton, Nothing)
            Else
                Dim cfg = Common.TodoServiceLocator.GetService(Of DBAccess.CustomerDB.Config)
                ' The descriptor's collection is overwritten with the configured one, which fixes
                ' Collection and disables collection selection.
                Me.CollectionName = cfg.CollectionName
                Return New CosmosDBAccessProvider(cfg, DBAccess.NoCache.Singleton, Nothing)
            End If
        End Function

    End Class

    Private Async Sub BulkDeleteExecute(obj As Boolean)
        Try
            ' Any failure, including malformed JSON, ends in the Catch block and is shown as a
            ' message.
            Dim l = JsonConvert.DeserializeObject(Of IEnumerable(Of IDPK))(DeleteIDSText)

            ' Nothing is deleted unless the user confirms with OK.
            Dim result = Await WPFServiceLocator.MainViewModel.WaitForInteraction(MessageboxInteractor.OkCancel($"{l.Count} Dokumente löschen?", "", ""))
            If result.ID <> InteractionChoice.OK.ID Then Exit Sub

            Dim tries = 0
            Dim successes = 0

            ' Deletes run one after another; failures are counted rather than stopping the loop,
            ' so the final message reports successes out of attempts.
            For Each itm In l
                tries += 1
                Dim success = Await Me.Target.DeleteByDatabaseID(Me.Collection, itm.id, itm.pk)
                If success Then successes += 1
            Next
            MsgBox($"{successes} von {tries} Dokumenten gelöscht")
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub
    '''<p>Abfrage von DI aller betroffenen Objekten</p>
    Private Async Sub QueryObjectsExecute()
        ' Selects only partition key and id, so the result has exactly the shape BulkDeleteExecute
        ' needs.
        Me.SQLText = $"SELECT c._INF.PartitionKey as pk , c.id FROM c {WhereClause}"
        Await GetResult()
        ' The query result string goes straight into the delete list, and the explicit change
        ' notification is needed because the setter raises none.
        DeleteIDSText = Result.StringResult
        RaisePropertyChanged("DeleteIDSText")
    End Sub

    Private _QueryResults As IEnumerable(Of ViewServiceObject)
    Private _Ref As ConcurrentBag(Of ViewServiceObject)
    Private _Docs As ConcurrentBag(Of String)

    ''' <summary>
    ''' Abfrage mit neuer Recieverfunktion
    ''' </summary>
    Private Async Sub RunQueryExecuteNew()
        'neue Liste vorbereiten
        [Set](Function() QueryResults, _QueryResults, New List(Of ViewServiceObject))
        ' Fresh bags per query keep documents from an earlier run out of the new result.
        _Ref = New ConcurrentBag(Of ViewServiceObject)
        _Docs = New ConcurrentBag(Of String)
        QueryResult = Nothing

        IsIndeterminate = True
        LoadedResultsCount = 0
        ' -1 marks the total as unknown, keeping TakeResults from matching while documents are
        ' still arriving.
        ResultCount = -1

        Dim sql = SQLText
        'Falls XML, fertigen code generieren
        If SQLText.StartsWith("<") Then
            ' Text starting with "<" is read as an XML filter fragment wrapped in a Watcher
            ' element, and its Where expression is turned into the SQL text.
            Dim f = XMLHelper.DeserializeFromString(Of Behaviors.Watcher)($"<Watcher>{SQLText}</Watcher>")
            Dim exp = CType(f, Behaviors.Filter).Where

            sql = $"SELECT {exp.SelectExpression} WHERE {CType(exp, Syrenia.Expressions.ExpressionBase).ToString}"
        End If

        ' Upper-casing makes the check case-insensitive, so "select value count(1) from c" also
        ' takes the path that only counts results.
        If sql.ToUpper.Contains(" VALUE ") Then
            Dim i = Await Target.ExecuteSQLQueryAsync(Of String)(Collection, New StringQuery(sql), AddressOf OnResultRecieved(Of String), AddressOf RecieveMetrics, BalancerSettings.DefaultSettings)
            ResultCount = i
        Else

            ' Passing Me registers this view model as the receiver, so documents arrive through
            ' RecieveResult and progress through RecieveUpdate.
            Dim i = Await Target.ExecuteSQLQueryAsyncNew(Of Document)(Collection, New StringQuery(sql), Me)
            ResultCount = i
        End If

    End Sub

    '''<p>Eigentliche Abfrage</p>
    Private Async Sub RunQueryExecute()

        Await GetResult()
        QueryResult = _Result.StringResult
        RaisePropertyChanged("QueryResult")

    End Sub

    ''' <summary>
    ''' Ausführen der Abfrage
    ''' </summary>
    Private Async Function GetResult() As Task(Of Boolean)
        ' Unlike RunQueryExecuteNew, this runs SQLText as typed, without XML translation, and
        ' keeps the whole result in _Result.
        _Result = Await Target.RunSQLQueryAsync(Of Object)(Collection, New StringQuery(SQLText), BalancerSettings.DefaultSettings)

        RaisePropertyChanged("Result")
        Return Result.Success
    End Function

    Private Async Sub DoBackup(obj As Boolean)
        ' Every document of the collection is written as its own file into this temporary folder
        ' by SaveToFileAsync.
        _Path = FileHelper.GetTempPath

        Dim c = Await Target.RawDocumentFeed(Of Long)(Collection, AddressOf SaveToFileAsync, "SELECT * FROM c")

        ' The total adds up the per-document values returned by SaveToFileAsync.
        MsgBox($"{c.Select(Of Long)(Function(R) R.Result).Sum()} Bytes saved in {_Path}")

    End Sub
End Class
End Namespace
