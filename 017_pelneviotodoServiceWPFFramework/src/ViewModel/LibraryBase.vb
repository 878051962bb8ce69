' Provides a generic base view model for a library: view models loaded from database documents,
' shown through a view that can be filtered, sorted and grouped. Reading Objects creates
' LibraryCollection, which takes its query from _GetExpression and calls _ModelFactory and
' _ViewFactory. ViewSource wraps Objects, DefaultView adds FilterItem to it, and Selector,
' ViewedObjects and the sort methods work through these lazily built objects. The expression, sort
' and group settings are read on first build, so subclasses must set them up before the first
' access.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Threading
Imports GalaSoft.MvvmLight
Imports GalaSoft.MvvmLight.CommandWpf
Imports GalaSoft.MvvmLight.Messaging
Imports GalaSoft.MvvmLight.Threading
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.Logging
Imports pelnevio.Common.WPFControls
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Common.Delegates
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.todoService.DBAccess.CosmosDBBase
Imports pelnevio.todoService.Behaviors
Imports pelnevio.todoService.Syrenia
Imports pelnevio.todoService.Syrenia.Expressions
Imports pelnevio.todoService.WPFFramework.ViewModel.AutoFilters
Imports Microsoft.Azure.Documents
Imports Xceed.Wpf.DataGrid
Imports pelnevio.todoService.ViewModel

Namespace ViewModel
    Public MustInherit Class LibraryBase(Of TModel As DBItemMessages.IDBItem, TViewModel As {Global.pelnevio.todoService.Common.ViewModel.ViewModelBase, IModelWrapper, IViewModel(Of TModel)})
        Inherits ConfirmableViewModelBase
        Implements IViewable, ISortDescriptionProvider, IColumnHandler, IValueProvider

        Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger())

        Public Sub New(desc As ViewModelDescriptorBase)
            MyBase.New(desc)

            ' The id only marks this instance in the debug log.
            _GUID = Guid.NewGuid.ToString

            log.Debug($">>>>New Library: {_GUID}")
        End Sub

        Private _GUID As String

        Public Overrides Sub _GetConfirmation(subject As Object, callback As IConfirmer.ConfirmationCallback)
            ' Blocks on a modal Yes/No box and calls back at once; any answer other than Yes is
            ' reported as Denied.
            If MsgBox(subject.ToString, MsgBoxStyle.YesNo, "Bitte bestätigen") = MsgBoxResult.Yes Then
                callback(IConfirmer.Confirmations.Confirmed)
            Else
                callback(IConfirmer.Confirmations.Denied)
            End If
        End Sub

#Region " Properties "

        ''' <summary>
        ''' The command takes the grid control as its parameter and looks up the export service each
        ''' time it runs.
        ''' </summary>
        Public ReadOnly Property ExportToExcelCommand As ICommand = New RelayCommand(Of DataGridControl)(Sub(c) TodoServiceLocator.GetService(Of ExcelExportService)().DoExport(c))


        Public ReadOnly Property ItemTemplate As DataTemplate
            Get
                ' The template name is looked up on every read, and a new empty DataTemplate is
                ' passed as the second argument each time.
                Return WPFServiceLocator.TryGetDataTemplate(FromDescriptor.ItemTemplateName, New DataTemplate())
            End Get
        End Property

        Public ReadOnly Property GroupTemplate As DataTemplate
            Get
                Return WPFServiceLocator.TryGetDataTemplate(FromDescriptor.GroupTemplateName, New DataTemplate())
            End Get
        End Property

        ''' <summary>
        ''' LibraryCollection calls _ModelFactory and _ViewFactory to turn stored documents into
        ''' models and models into view models. The base _ModelFactory throws, so a loading subclass
        ''' must override it; the base _ViewFactory makes the library's own views (_MakeViewsAsync).
        ''' It runs on the collection's loading thread, not on the UI thread.
        ''' </summary>
        Protected Overridable Function _GetObjectsOverride() As IEnumerable(Of TViewModel)
            Return Nothing
        End Function

        Protected Overridable Function _ModelFactory(document As Document) As TModel
            Throw New NotImplementedException
        End Function

        Protected Overridable Function _ViewFactory(source As TModel) As IEnumerable(Of TViewModel)
            ' GetAwaiter().GetResult blocks until the views exist and rethrows a failure as
            ' itself, not wrapped in an AggregateException.
            Return _MakeViewsAsync(source).GetAwaiter().GetResult()
        End Function

        Protected MustOverride Function _MakeViewsAsync(source As TModel) As Task(Of IEnumerable(Of TViewModel))

        Protected Function _GetUniqueKey() As String
            ' DirectCast throws if the descriptor is not an ILibraryDescriptor. Without a
            ' descriptor, each call returns a different new GUID, so the key is not stable.
            If Me.FromDescriptor IsNot Nothing Then
                Return DirectCast(Me.FromDescriptor, ILibraryDescriptor).LibraryID
            Else
                Return Guid.NewGuid.ToString
            End If
        End Function

        Public ReadOnly Property LoadCount As Integer = 0

        Private _Objects As LibraryCollection

        Public ReadOnly Property Objects As ObservableCollectionEx(Of TViewModel)
            Get
                ' The first read builds LibraryCollection, whose constructor calls _GetExpression;
                ' this is the point where the query is fixed.
                If _Objects Is Nothing Then
                    _Objects = New LibraryCollection(Me)
                End If

                Return _Objects
            End Get
        End Property

        Private _SearchToken As String = ""
        Public Property SearchToken As String
            Get
                ' Nothing also compares equal to "" in VB, so a read never returns an empty token.
                ' Assigning "" or Nothing makes the next read generate a new GUID.
                If _SearchToken = "" Then
                    _SearchToken = Guid.NewGuid.ToString
                End If

                Return _SearchToken
            End Get
            Set(value As String)
                [Set](Function() SearchToken, _SearchToken, value)
            End Set
        End Property

        Public ReadOnly Property IsReadOnly As Boolean
            Get
                ' Throws if FromDescriptor is not an ILibraryDescriptor; ShowNewObjectControl
                ' follows the same rule.
                Return DirectCast(FromDescriptor, ILibraryDescriptor).IsReadOnly
            End Get
        End Property

        Public ReadOnly Property ShowNewObjectControl As Boolean
            Get
                Return DirectCast(FromDescriptor, ILibraryDescriptor).ShowNewObjectControl
            End Get
        End Property

        Private _ViewSource As CollectionViewSource

        ''' <summary>
        ''' Called only once, by ViewSource, which then sets Source itself; an override need not set
        ''' it.
        ''' </summary>
        Public Overridable Function GetViewSource() As CollectionViewSource
            Return New LibraryViewSource(Me)
        End Function

        Public ReadOnly Property ViewSource As CollectionViewSource Implements IViewable.ViewSource
            Get
                If _ViewSource Is Nothing Then
                    _ViewSource = GetViewSource()

                    _ViewSource.Source = Objects
                    ' Live shaping lets the view re-sort or re-filter items whose properties
                    ' change, without a full refresh.
                    _ViewSource.IsLiveFilteringRequested = True
                    _ViewSource.IsLiveSortingRequested = True
                End If

                Return _ViewSource
            End Get
        End Property

        Private _DefaultView As ICollectionView

        Public ReadOnly Property DefaultView As ICollectionView Implements IViewable.DefaultView
            Get
                If _DefaultView Is Nothing Then
                    _DefaultView = ViewSource.View

                    ' A filter already placed on the view is combined with FilterItem through
                    ' PredicateHelpers.And rather than replaced.
                    If _DefaultView.Filter Is Nothing Then
                        _DefaultView.Filter = AddressOf FilterItem
                    Else
                        _DefaultView.Filter = PredicateHelpers.And(_DefaultView.Filter, AddressOf FilterItem)
                    End If
                End If

                Return _DefaultView
            End Get
        End Property

        ''' <summary>
        ''' A view set here does not get FilterItem attached, and a Selector built earlier keeps the
        ''' view it was given.
        ''' </summary>
        Public Sub SetDefaultView(value As ICollectionView)
            [Set](Function() DefaultView, _DefaultView, value)
        End Sub

        Private _Selector As CollectionViewSelector

        Public ReadOnly Property Selector As CollectionViewSelector
            Get
                If _Selector Is Nothing Then
                    _Selector = New CollectionViewSelector(DefaultView)
                End If

                Return _Selector
            End Get

        End Property

        Public ReadOnly Property ViewedObjects As IEnumerable(Of TViewModel)
            Get
                ' Items come out in the view's current filtered, sorted order.
                Return DefaultView.Cast(Of TViewModel)
            End Get
        End Property

        Public Sub GroupBy(del As GroupDescriptionDelegate)
            ' Each call adds another level, so calling it twice groups by the second key inside
            ' the first.
            ViewSource.GroupDescriptions.Add(New DynamicGroupDescription(del))
        End Sub

        Public Sub SortByDeferred(propertyName As String, direction As String)
            ' CheckBeginInvokeOnUI runs the sort at once when called on the UI thread, otherwise
            ' queues it on the dispatcher.
            DispatcherHelper.CheckBeginInvokeOnUI(Sub() SortBy(propertyName, direction))
        End Sub

        Public Sub SortBy(propertyName As String, direction As String)
            ' Clearing first leaves a single sort key. Only "asc", in any case, sorts ascending;
            ' "ASC" is ascending, while "desc", "" or any other text is descending. A Nothing
            ' direction throws on ToLower.
            ViewSource.SortDescriptions.Clear()

            If direction.ToLower = "asc" Then
                ViewSource.SortDescriptions.Add(New SortDescription(SortPropertyName(propertyName), ListSortDirection.Ascending))
            Else
                ViewSource.SortDescriptions.Add(New SortDescription(SortPropertyName(propertyName), ListSortDirection.Descending))
            End If
        End Sub

        ''' <summary>
        ''' Lets subclasses map a requested column name to the property actually sorted on.
        ''' </summary>
        Public Overridable Function SortPropertyName(s As String) As String
            Return s
        End Function

        Public Sub SortBy(sorter As SortDelegate)
            ' The cast requires DefaultView to be a ListCollectionView. Setting CustomSort clears
            ' the view's SortDescriptions, so this replaces any SortBy by property.
            DirectCast(DefaultView, ListCollectionView).CustomSort = New DynamicSorter(sorter)
        End Sub

        Private _ObjectFilter As FilterDelegate

        Public Property ObjectFilter As FilterDelegate
            Get
                If _ObjectFilter Is Nothing Then
                    ' With no filter set, every item passes; assigning Nothing brings back this
                    ' accept-all filter on the next read.
                    _ObjectFilter = Function(i) True
                End If

                Return _ObjectFilter
            End Get
            Set(value As FilterDelegate)
                _ObjectFilter = value
            End Set
        End Property

        Private Function FilterItem(obj As Object) As Boolean
            ' Null entries are hidden before the delegate runs, so ObjectFilter never receives
            ' Nothing from the view.
            If obj Is Nothing Then Return False

            Return ObjectFilter(obj)
        End Function

        ''' <summary>
        ''' The default accepts everything; LibraryViewSource calls it for each item it checks.
        ''' </summary>
        Protected Overridable Function _ObjectFilterAsnyc(o As Object) As Task(Of Boolean)
            Return Task.FromResult(True)
        End Function

        ''' <summary>
        ''' Filters the shown view again; a view not yet made is left unmade.
        ''' </summary>
        Protected Overrides Function _RefreshAsync() As System.Threading.Tasks.Task(Of Boolean)
            _DefaultView?.Refresh()
            Return Task.FromResult(True)
        End Function


        Protected _NoLoader As Boolean = False

        Private _Loader As DBDocumentLoader(Of TModel)

        Public ReadOnly Property Loader As DBDocumentLoader(Of TModel)
            Get
                ' _NoLoader takes precedence, so the property returns Nothing whenever it is set.
                If _NoLoader Then
                    Return Nothing
                End If

                If _Loader Is Nothing Then
                    Return Nothing
                End If

                Return _Loader
            End Get
        End Property


        Private _BatchCommands As ObservableCollection(Of ViewBatchCommand(Of TViewModel))
        Public ReadOnly Property BatchCommands As IEnumerable(Of ViewBatchCommand(Of TViewModel))
            Get
                ' Built once. Each command is bound to Objects, so this read may also create the
                ' collection and run its query.
                If _BatchCommands Is Nothing Then
                    Try
                        _BatchCommands = New ObservableCollection(Of ViewBatchCommand(Of TViewModel))
                        Dim libdesc = TryCast(FromDescriptor, ILibraryDescriptor)

                        For Each cmdmodel In libdesc.BatchCommands
                            Dim cmd As New ViewBatchCommand(Of TViewModel)(cmdmodel, Objects, True)
                            _BatchCommands.Add(cmd)
                        Next
                    Catch ex As Exception
                        log.Warn("Could not get BatchCommands")
                    End Try
                End If

                Return _BatchCommands
            End Get
        End Property

        Private _SortDescriptionProvider As ISortDescriptionProvider

        Public Property SortDescriptionProvider As ISortDescriptionProvider
            Get
                If _SortDescriptionProvider Is Nothing Then
                    ' Defaults to the library itself, which supplies _DefaultSortDescriptions. A
                    ' different provider must be set before ViewSource is first read, because
                    ' LibraryViewSource copies its descriptions when it is built.
                    _SortDescriptionProvider = Me
                End If

                Return _SortDescriptionProvider
            End Get
            Set(value As ISortDescriptionProvider)
                _SortDescriptionProvider = value
            End Set
        End Property

        Private _DefaultSortDescriptions As New SortDescriptionCollection

        Public ReadOnly Property SortDescriptions As SortDescriptionCollection Implements ISortDescriptionProvider.SortDescriptions
            Get
                Return _DefaultSortDescriptions
            End Get
        End Property

        Private _DefaultGroupDescriptions As New List(Of GroupDescription)

        Public ReadOnly Property DefaultGroupDescriptions As List(Of GroupDescription)
            Get
                ' Copied into the view source when it is built; later changes do not reach an
                ' existing view.
                Return _DefaultGroupDescriptions
            End Get
        End Property

#End Region

#Region " IViewable "

        Public ReadOnly Property SelectedItems As IEnumerable(Of TViewModel)
            Get
                ' Scans all of Objects, not the filtered view, so selected items the filter hides
                ' are still included; AnySelected follows the same rule.
                Return Objects.Where(Function(Item) Item.IsSelected)
            End Get
        End Property

        Public ReadOnly Property AnySelected As Boolean
            Get
                Return Objects.Any(Function(i) i.IsSelected)
            End Get
        End Property

#End Region

#Region " Columns "

        Public Sub OnColumnCollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs) Implements IColumnHandler.OnColumnCollectionChanged
            ' Errors from adjusting columns, including a sender that is not a ColumnCollection,
            ' are logged and swallowed so the grid's collection change goes on.
            Try
                _RectifyColumns(sender)
            Catch ex As Exception
                log.Warn(ex, "Could not rectify Columns")
            End Try
        End Sub

        Protected Overridable Sub _RectifyColumns(columns As ColumnCollection)

        End Sub

#End Region

#Region " Parameters "

        Protected Overridable ReadOnly Property QueryParameters As Dictionary(Of String, Object) = New Dictionary(Of String, Object)

        ''' <summary>
        ''' Values come in the dictionary's enumeration order, which decides which one fills {0},
        ''' {1} and so on in GetValue.
        ''' </summary>
        Public Function GetParameters() As List(Of Object) Implements IValueProvider.GetParameters
            Return QueryParameters.Values.ToList()
        End Function

        Public Function GetValue(source As IResolvableValue, localValue As Object) As Object Implements IValueProvider.GetValue
            ' The first match wins: a resource name, then a parameter name, then formatting with
            ' all parameters, then the local value. Nothing counts as empty in these comparisons.
            ' A parameter name missing from the dictionary throws. For example, the local value
            ' "Owner = {0}" with a single parameter "abc" gives "Owner = abc".
            If source.ValueResourceName <> "" Then
                Return BehaviorBase.Dictionaries.GetValue(source, localValue)
            ElseIf source.ParameterName <> "" Then
                Return QueryParameters(source.ParameterName)
            ElseIf QueryParameters.Count > 0 Then
                Return String.Format(localValue.ToString, GetParameters.ToArray())
            Else
                Return localValue
            End If
        End Function

        Public Sub AddParameter(name As String, value As Object) Implements IValueProvider.AddParameter
            ' Writing an existing name replaces its value instead of adding a second one.
            _QueryParameters(name) = value
        End Sub

#End Region

#Region " LibraryCounter "

        Private _LibraryCounterBag As ViewCounterBag(Of TViewModel)

        Public ReadOnly Property LibraryCounterBag As ViewCounterBag(Of TViewModel)
            Get
                If _LibraryCounterBag Is Nothing Then
                    ' GetStatItems is read once, when the bag is first built.
                    _LibraryCounterBag = New ViewCounterBag(Of TViewModel)(GetStatItems)
                End If

                Return _LibraryCounterBag
            End Get
        End Property

        Public Overridable Function GetStatItems() As IEnumerable(Of IStatSource)
            Return Enumerable.Empty(Of IStatSource)
        End Function

#End Region

        Protected Overrides Sub _Dispose()

        End Sub

        ''' <summary>
        ''' Connects the shared document-loading collection to its host library. The query text and
        ''' the model and view factories all come from the host.
        ''' </summary>
        Public Class LibraryCollection
            Inherits TodoDocumentObjectViewCollectionBase(Of TModel, TViewModel)

            Public ReadOnly Property TestMe As String = "I bims"
            Private _Host As LibraryBase(Of TModel, TViewModel)
            Public Sub New(host As LibraryBase(Of TModel, TViewModel))
                ' _GetExpression runs on the host passed in, before _Host is assigned, and its
                ' text becomes the collection's query.
                MyBase.New(host._GetExpression.ToString)
                _Host = host
            End Sub

            Protected Overrides Function MakeViewsFromServiceObject(so As TModel) As IEnumerable(Of TViewModel)
                Return _Host._ViewFactory(so)
            End Function

            Protected Overrides Function GetModelFromDatabaseDocument(document As Document) As TModel
                Return _Host._ModelFactory(document)
            End Function

            Public Async Function WaitUntilDone() As Task
                ' Checks _Done every 50 ms and has no timeout or cancellation, so it only finishes
                ' once _Done becomes true.
                While Not _Done
                    Await Task.Delay(50)
                End While
            End Function
        End Class

        Protected MustOverride Function _GetExpression() As RootExpression

        Public Class LibraryViewSource
            Inherits SearchableCollectionViewSourceBase

            Protected _Library As LibraryBase(Of TModel, TViewModel)

            Protected Overrides Function _CustomMatch(objectToFilter As IFindable) As Task(Of Boolean)
                ' With no library, every item matches; otherwise the library's async filter
                ' decides.
                If _Library Is Nothing Then
                    Return Task.FromResult(True)
                Else
                    Return _Library._ObjectFilterAsnyc(objectToFilter)
                End If
            End Function

            Public Sub New(library As LibraryBase(Of TModel, TViewModel))
                _Library = library

                ' The provider's descriptions are copied at construction, and each sort property
                ' is registered for live sorting; later changes to the provider's collection are
                ' not picked up.
                For Each item In _Library.SortDescriptionProvider.SortDescriptions
                    SortDescriptions.Add(item)
                    LiveSortingProperties.Add(item.PropertyName)
                Next

                For Each item In _Library.DefaultGroupDescriptions
                    GroupDescriptions.Add(item)
                Next
            End Sub
        End Class
    End Class
End Namespace
