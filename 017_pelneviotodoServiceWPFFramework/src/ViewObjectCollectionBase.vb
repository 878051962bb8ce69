' Keeps an observable collection of view models in step with database documents streamed by a
' ReactiveItemLoader. The nested ModelLoader starts in the constructor and, on each result batch,
' calls StartProcessingResults, which drains the loader's queue into _Holder, keyed by each
' model's unique key. Only when the last batch arrives are the held views moved into the
' collection, replacing entries with the same key, while deletions remove entries at once.
' Subclasses supply the document-to-model conversion, the key and the views for a model.
Imports System.Collections.Concurrent
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.Utilities.Interfaces
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Common.ViewModel

Public MustInherit Class ViewObjectCollectionBase(Of TDatabaseDocument, TModel As IUniqueModel, TViewModel As IViewModel(Of TModel))
    Inherits ObservableCollectionEx(Of TViewModel)

    Private Const ViewUpdatePartitionSize As Integer = 32
    Public Property Title As String
    Public ReadOnly Property Status As New CollectionStatus
    Public ReadOnly Property Loader As ModelLoader
    Public ReadOnly Property WhereClause As String
    Public ReadOnly Property ModelSelector As String

    ''' <summary>
    ''' Views built per model key, held until the last batch; a later model with the same key
    ''' replaces the earlier views.
    ''' </summary>
    Private _Holder As New ConcurrentDictionary(Of String, List(Of TViewModel))
    ''' <summary>
    ''' Serialises queue draining so two result callbacks never process at once.
    ''' </summary>
    Private ReadOnly _ProcessLock As New SemaphoreSlim(1, 1)


    Protected Sub New(modelSelector As String, where As String)
        _WhereClause = where
        _ModelSelector = modelSelector

        ' ModelSelector and WhereClause are assigned first because the ModelLoader constructor
        ' reads them to build its query.
        _Loader = New ModelLoader(Me)
        Loader.StartLoading()
    End Sub

    Protected _Done As Boolean = False

    Private Sub ProcessQueue()
        While Not Loader.ItemsQueue.IsEmpty
            Dim obj As TModel = Nothing
            If Loader.ItemsQueue.TryDequeue(obj) Then
                Status.CountInterlocked(True)
                _Holder(obj.UniqueModelKey) = New List(Of TViewModel)(MakeViewsFromServiceObject(obj))
            End If
        End While
    End Sub
    Private Sub OnAllResultsRecieved()
        If Count > 0 Then
            Using delayed = DelayNotifications()
                ' Existing items whose key is held are removed first, so reloaded models replace
                ' their old views instead of duplicating them.
                delayed.RemoveAll(Function(o) _Holder.ContainsKey(o.Model.UniqueModelKey))
            End Using
        End If

        Using delayed = DelayNotifications()
            For Each batch In _Holder.Values
                For Each item As TViewModel In batch
                    delayed.Add(item)
                Next
            Next
        End Using
        ' Clearing afterwards means the next load starts with an empty holder.
        _Holder.Clear()

        Status.SetIdle()
        _Done = True
    End Sub

    Private Async Sub StartProcessingResults(mode As ReactiveItemLoader(Of TDatabaseDocument, TModel).LoaderModes, lastBatch As Boolean)
        ' In Update mode this retries every 300 ms until TrySetBusy succeeds; other modes go on
        ' after a single attempt, even if it fails.
        While Not Status.TrySetBusy AndAlso mode = ReactiveItemLoader(Of TDatabaseDocument, TModel).LoaderModes.Update
            Await Task.Delay(300)
        End While

        Await _ProcessLock.WaitAsync()
        Try
            ' Draining runs through Task.Run; collection changes wait until OnAllResultsRecieved.
            Await Task.Run(AddressOf ProcessQueue)
            If lastBatch Then OnAllResultsRecieved()
        Finally
            _ProcessLock.Release()
        End Try
    End Sub

    Protected MustOverride Function MakeViewsFromServiceObject(so As TModel) As IEnumerable(Of TViewModel)
    Protected MustOverride Function GetModelFromDatabaseDocument(document As TDatabaseDocument) As TModel
    Protected MustOverride Function GetKeyFromDatabaseDocument(model As TDatabaseDocument) As ReactiveItemLoader(Of TDatabaseDocument, TModel).IDWrapper
    Protected Sub RemoveAllByKey(documentIDs As IEnumerable(Of String))
        Using DelayNotifications()
            Me.RemoveAll(Function(i) documentIDs.Contains(i.Model.UniqueModelKey))
        End Using
    End Sub

    Public Class ModelLoader : Inherits ReactiveItemLoader(Of TDatabaseDocument, TModel)
        Private _Parent As ViewObjectCollectionBase(Of TDatabaseDocument, TModel, TViewModel)

        Public Sub New(parent As ViewObjectCollectionBase(Of TDatabaseDocument, TModel, TViewModel))
            ' The caller's clause is wrapped in parentheses and ANDed with DocumentStatus = 1, so
            ' an OR inside it cannot bypass the status filter; for example "a OR b" becomes "((a
            ' OR b) AND (c._INF.DocumentStatus = 1))".
            MyBase.New(TodoServiceLocator.CustomerDB, parent.ModelSelector, $"(({parent.WhereClause}) AND (c._INF.DocumentStatus = 1))", Nothing)
            _Parent = parent
        End Sub

        Protected Overrides Sub OnResultsReady(mode As LoaderModes, complete As Boolean)
            _Parent.StartProcessingResults(mode, complete)
        End Sub

        Protected Overrides Sub OnDeleted(documentIDs As IEnumerable(Of String))
            _Parent.RemoveAllByKey(documentIDs)
        End Sub

        Protected Overrides Function MakeViewModel(document As TDatabaseDocument) As Task(Of TModel)
            Return Task.Run(Function() _Parent.GetModelFromDatabaseDocument(document))
        End Function

        Protected Overrides Function GetKeyFromModel(model As TDatabaseDocument) As IDWrapper
            Return _Parent.GetKeyFromDatabaseDocument(model)
        End Function
    End Class
End Class
