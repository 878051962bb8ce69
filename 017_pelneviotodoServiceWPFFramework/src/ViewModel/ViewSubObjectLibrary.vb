' Shows a library grid with one row per stored service object, or one row per child of a
' configured sub-object collection, and optionally passes those rows through a script that can
' replace them. The descriptor returned by MyDescriptor drives everything: it picks the sub-object
' path, the column paths, the view-generator script and the saved setups. LibraryPaths feeds
' GetDataGridProperties, StatFunctions and RequestPropertiesAsync. Both LibraryPaths and
' GetDataGridProperties are cached until a behavior update message clears them. Row visibility
' comes from Filter, which is installed as the object filter on the first refresh and combines
' setup, custom-expression, auto-filter and search checks.
Imports System.ComponentModel
Imports System.Windows.Input
Imports System.Xml.Serialization
Imports GalaSoft.MvvmLight.CommandWpf
Imports GalaSoft.MvvmLight.Messaging
Imports Xceed.Wpf.DataGrid.Stats
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.WPFControls
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.todoService.Definition
Imports pelnevio.todoService.FieldDefinitions
Imports pelnevio.todoService.ServiceModel
Imports pelnevio.todoService.ViewModel
Imports pelnevio.todoService.WPFFramework.StatFunctions
Imports pelnevio.todoService.WPFFramework.ViewModel.AutoFilters

Namespace ViewModel

    Partial Public Class ViewSubObjectLibrary
        Inherits ViewCustomerLibraryBase(Of LibraryRowWrapper)
        Implements IDataGridPropertyProvider
        Implements ISearchable

        ''' <summary>
        ''' Shared by all instances; errors caught in row building, property loading and stat setup
        ''' are logged here and not rethrown.
        ''' </summary>
        Private Shared ReadOnly log As LogService = New LogService(
                NLog.LogManager.GetCurrentClassLogger())

        ''' <summary>
        ''' Back-reference fields are read with a query on their full path, and plain fields with
        ''' the row's value at the field's PathInfo. Any other kind of field descriptor yields
        ''' Nothing.
        ''' </summary>
        Protected Overrides Function GetValueFromViewModel(item As LibraryRowWrapper, field As FieldDescriptionBase) As _
            Common.ObservableValueBase

            Dim bRefDesc = TryCast(field, BackReferenceDescription)

            If bRefDesc IsNot Nothing Then
                Return item.BackRefQuery(bRefDesc.FullPath)
            Else
                Dim fieldDesc = TryCast(field, FieldDescription)

                If fieldDesc IsNot Nothing Then
                    Return item.GetValue(PathInfo.GetPathInfo(field))
                End If
            End If

            Return Nothing
        End Function

        Private Shared _Counter As Integer = 0
        Private Async Function _MakeCustomerViewsFromScript(input As IEnumerable(Of LibraryRowWrapper)) As _
            Task(Of IEnumerable(Of LibraryRowWrapper))

            ' Hands the built rows to the descriptor's view-generator script as a list, so the
            ' script receives a fully built collection.
            Dim l = Await WPFServiceLocator.ClientEnvironment.Script.Resource.Engine.CallAsync(MyDescriptor.ViewGenerator, input.ToList())

            If l Is Nothing Then
                ' A script that returns Nothing yields no rows at all, not the unchanged input.
                Return Enumerable.Empty(Of LibraryRowWrapper)()

            Else
                Dim t As IEnumerable(Of Object) = CType(l, IEnumerable).Cast(Of Object)()
                ' The cast runs lazily when the result is enumerated, so a script element that is
                ' not a LibraryRowWrapper throws InvalidCastException at that later point.
                Dim result = t.Select(Function(Item) CType(Item, LibraryRowWrapper))

                Return result
            End If

        End Function

        ''' <summary>
        ''' Builds the rows for one source object: one row per current child when a sub-object path
        ''' is configured, otherwise a single row for the object itself.
        ''' </summary>
        Protected Overrides Async Function _MakeCustomerViewsAsync(source As ServiceObject) _
            As Task(Of IEnumerable(Of LibraryRowWrapper))

            Dim result As New List(Of LibraryRowWrapper)

            Try
                Dim temp = New ViewServiceObject(source, WPFServiceLocator.ViewWorkspace.WorkspaceContext, Nothing)
                ' The display name is loaded before any rows are wrapped around the view object.
                Await temp.DisplayName.LoadAsync()


                If MyDescriptor IsNot Nothing AndAlso MyDescriptor.SubObjectPath <> "" Then
                    ' The lookup yields Nothing when the object has no such sub-object collection;
                    ' that case adds no rows.
                    Dim vSub = temp.SubObjects(MyDescriptor.SubObjectPath)

                    If vSub IsNot Nothing Then
                        For Each item In vSub.CurrentChildren()
                            ' Each child is cast to ViewServiceSubObject, so a child of any other
                            ' type throws. That exception is caught below and the rows added so
                            ' far are kept.
                            result.Add(New LibraryRowWrapper(DirectCast(item, ViewServiceSubObject),
                                                             IsReadOnly, Me))
                        Next
                    End If

                Else
                    result.Add(New LibraryRowWrapper(temp, IsReadOnly, Me))
                End If


            Catch ex As Exception
                ' A failure is logged and does not propagate; whatever rows were built before it
                ' are still returned or passed to the script.
                log.Error(ex, "Error while making ViewObjects", Nothing)
            End Try

            ' An empty ViewGenerator means no script step, so the rows go out exactly as built.
            If MyDescriptor.ViewGenerator = "" Then
                Return result

            Else
                Return Await _MakeCustomerViewsFromScript(result)

            End If
        End Function


        ''' <summary>
        ''' Turns a column name into a binding path on the row's Value indexer, e.g. "Status"
        ''' becomes "Value[Status]".
        ''' </summary>
        Public Overrides Function SortPropertyName(s As String) As String
            Return $"Value[{s}]"
        End Function


        Public Sub New(desc As ViewModelDescriptorBase)

            MyBase.New(desc)

            ' Subscribes this instance to client updates so that a behavior change can invalidate
            ' the cached column definitions.
            WPFServiceLocator.Messenger.Register(Of ClientUpdateMessage)(Me, AddressOf OnClientUpdateChanged)

        End Sub

        Private Sub OnClientUpdateChanged(obj As ClientUpdateMessage)
            ' Only behavior changes clear the caches. Clearing both forces the next read of
            ' LibraryPaths and GetDataGridProperties to rebuild from the current definitions.
            If obj.ChangeSource = ClientUpdateMessage.ChangeSources.Behavior Then
                _NewPaths = Nothing
                _LibraryPaths = Nothing

            End If

        End Sub

        Protected Overrides Function _MatchView(id As DatabaseObjectIdentity, view As LibraryRowWrapper) _
            As Boolean
            ' A row belongs to an identity when its source object's ID equals the document ID, so
            ' every sub-object row of one document matches that document.
            Return view.SourceViewObject.ID = id.DocumentID
        End Function

        ''' <summary>
        ''' Nothing whenever the descriptor this view was created from does not implement
        ''' ILibraryDescriptor.
        ''' </summary>
        Public ReadOnly Property MyDescriptor As ILibraryDescriptor
            Get
                If FromDescriptor IsNot Nothing AndAlso TypeOf FromDescriptor Is ILibraryDescriptor Then
                    Return CType(FromDescriptor, ILibraryDescriptor)

                Else
                    Return Nothing

                End If
            End Get
        End Property

        Private ReadOnly _ClearLayoutCommand As New RelayCommand(Of SubObjectGridView)(AddressOf ClearLayoutExecute)

        ' ReSharper disable once InconsistentNaming
        Public ReadOnly Property ClearLayoutCommand As ICommand
            Get
                Return _ClearLayoutCommand
            End Get
        End Property

        ''' <summary>
        ''' Resets the grid's collection view by removing all grouping, all sorting and the filter.
        ''' The parameter is the grid passed as the command parameter.
        ''' </summary>
        Private Sub ClearLayoutExecute(obj As SubObjectGridView)
            obj.DataGridCollectionView.GroupDescriptions.Clear()
            obj.DataGridCollectionView.SortDescriptions.Clear()
            obj.DataGridCollectionView.Filter = Nothing
        End Sub

        ''' <summary>
        ''' The can-execute check keeps this command disabled while no rows are selected.
        ''' </summary>
        Private ReadOnly _SpawnEmailGenerator As New RelayCommand(AddressOf SpawnMailGeneratorExecute,
                                                                  AddressOf AreAnyItemsSelected)

        Public ReadOnly Property SpawnEmailGenerator As ICommand
            Get
                Return _SpawnEmailGenerator
            End Get
        End Property

        Public ReadOnly Property SpawnWordGenerator As ICommand
            Get
                Return _SpawnWordGenerator
            End Get
        End Property

        ''' <summary>
        ''' Uses the same selection check as the mail command.
        ''' </summary>
        Private ReadOnly _SpawnWordGenerator As New RelayCommand(AddressOf SpawnWordGeneratorExecute,
                                                                 AddressOf AreAnyItemsSelected)

        Private Sub SpawnMailGeneratorExecute()
            Dim tmp = SelectedItems

            If tmp.Count > 0 Then
                ' Distinct passes each source object on once, even when several selected
                ' sub-object rows come from the same object.
                WPFServiceLocator.CallIntoView(
                    New ViewMultiMailGenerator(tmp.Select(Function(Item) Item.SourceViewObject).Distinct(), Nothing) _
                        With {.UserCanChooseTemplate = True})
            End If
        End Sub

        Private Sub SpawnWordGeneratorExecute()
            Dim tmp = SelectedItems

            If tmp.Count > 0 Then
                WPFServiceLocator.CallIntoView(
                    New WordTemplateCreator(tmp.Select(Function(Item) Item.SourceViewObject).Distinct()) _
                        With {.UserCanChooseTemplate = True})
            End If
        End Sub

        Private Function AreAnyItemsSelected() As Boolean
            Return SelectedItems.Count > 0
        End Function

        ''' <summary>
        ''' Writes through the row's Value indexer, so the path uses the same key form as
        ''' SortPropertyName.
        ''' </summary>
        Private Sub SetValueForItem(arg1 As LibraryRowWrapper, arg2 As String, arg3 As Object)
            arg1.Value(arg2).Value = arg3
        End Sub

        Private Function GetAvailablePaths() As List(Of PathInfo)
            ' Lists every view-object property that the source definitions expose below the
            ' sub-object path, turned into PathInfo entries.
            Return ViewObjectPropertySet.FromSourceDefinitions(SourceDefinitions,
                    MyDescriptor.SubObjectPath).ViewObjectProperties.Select(Function(VP) PathInfo.GetPathInfo(VP)).
                    ToList()

        End Function

        ''' <summary>
        ''' Builds the set of column paths once and caches it in _LibraryPaths until a behavior
        ''' update clears it.
        ''' </summary>
        Public ReadOnly Property LibraryPaths As IEnumerable(Of PathInfo)
            Get
                If _LibraryPaths Is Nothing Then
                    ' An explicit field list takes precedence over the Paths string.
                    If MyDescriptor.Fields IsNot Nothing AndAlso MyDescriptor.Fields.Fields.Count > 0 Then

                        Dim temp = MyDescriptor.Fields.Fields.Select(Function(FD) PathInfo.GetPathInfo(FD))

                        Select Case MyDescriptor.Fields.FieldMode
                            Case FieldCollection.FieldModes.Add

                                ' Add mode starts from all available paths and adds the listed
                                ' fields. How duplicates collapse depends on PathInfo equality.
                                _LibraryPaths = New HashSet(Of PathInfo)(GetAvailablePaths())

                                For Each item In temp
                                    _LibraryPaths.Add(item)
                                Next

                            Case FieldCollection.FieldModes.Subtract

                                ' Subtract mode removes available paths by comparing Path strings.
                                ' Example: available a, b, c with listed b leaves a and c.
                                _LibraryPaths = New HashSet(Of PathInfo)(GetAvailablePaths.Where(
                                                                             Function(Path) Not temp.Any(
                                                                                 Function(p) p.Path = Path.Path)))

                            Case FieldCollection.FieldModes.Exclusive
                                ' Exclusive mode shows only the listed fields.
                                _LibraryPaths = New HashSet(Of PathInfo)(temp)
                        End Select


                    Else
                        ' Without a field list, "*" means every available path. Any other value is
                        ' read as a comma-separated list of paths.
                        If MyDescriptor.Paths = "*" Then
                            _LibraryPaths = New HashSet(Of PathInfo)(GetAvailablePaths)

                        Else
                            _LibraryPaths = New HashSet(Of PathInfo)(MyDescriptor.Paths.SplitAndTrim(",", False).Select(
                                                                                                                Function(
                                                                                                                    P) _
                                                                                                                    PathInfo.GetPathInfo(
                                                                                                                        P)))

                        End If

                    End If
                End If


                ' Runs on every read, not only when the set is built: internal paths that are not
                ' hidden are always added, and the set keeps repeated adds from growing it.
                For Each item In From PI In PathInfo.Internals
                                 Where PI.Value.Hidden = False
                                 Select PI.Value.PathInfo

                    _LibraryPaths.Add(item)

                Next


                Return _LibraryPaths
            End Get
        End Property

        Public ReadOnly Property GetDataGridProperties As IEnumerable(Of TodoDataGridItemProperty) Implements _
            IDataGridPropertyProvider.GetDataGridProperties
            Get
                ' The column list is built once and cached in _NewPaths until a behavior update
                ' clears it.
                If _NewPaths Is Nothing Then
                    _NewPaths = New List(Of TodoDataGridItemProperty)

                    ' The main property always comes first, ahead of the path columns.
                    _NewPaths.Add(New TodoDataGridItemMainProperty(Me))
                    Dim subObj As DefinitionSubObject = Nothing
                    If MyDescriptor IsNot Nothing AndAlso MyDescriptor.SubObjectPath <> "" Then
                        ' The sub-object definition is looked up in the first source definition
                        ' only, and is cast to DefinitionSubObject so that columns resolve
                        ' relative to it.
                        subObj = CType(DirectCast(SourceDefinitions.First(), DefinitionWithItems).FindDefinitionByID(
                            MyDescriptor.SubObjectPath), DefinitionSubObject)
                    End If

                    For Each item In LibraryPaths
                        Dim p = TodoDataGridItemProperty.FromPathInfo(item, SourceDefinitions, subObj, Me)

                        ' Paths that cannot be turned into a grid property are skipped rather than
                        ' added as empty columns.
                        If p IsNot Nothing Then
                            _NewPaths.Add(p)
                        End If
                    Next
                End If

                Return _NewPaths
            End Get
        End Property

        Private ReadOnly _ExportToXMLCommand As New RelayCommand(Of XMLExportOptions)(AddressOf ExportToXMLExecute)

        ' ReSharper disable once InconsistentNaming
        Public ReadOnly Property ExportToXMLCommand As ICommand
            Get
                Return _ExportToXMLCommand
            End Get
        End Property

        Private Sub ExportToXMLExecute(options As XMLExportOptions)
            ' With no options passed, the first XML export setting of the applied setup is used,
            ' or default options if there are none.
            If options Is Nothing Then
                If AppliedSetup.XMLExports.Items.Count > 0 Then
                    options = AppliedSetup.XMLExports.Items.First()

                Else
                    options = New XMLExportOptions()
                End If
            End If

            ' Each accepted selected row contributes one XML fragment inside a single Items root
            ' element.
            Dim builder As New Text.StringBuilder("<Items>" & Environment.NewLine)
            For Each item In SelectedItems

                ' AcceptID decides per source object ID whether that row is written at all.
                If options.AcceptID(item.SourceViewObject.ID) Then builder.AppendLine(item.SourceViewObject.ToXml(options))
            Next
            builder.AppendLine("</Items>")

            ' The file chosen in the save dialog is overwritten, because append is False.
            FileIO.FileSystem.WriteAllText(
                FileEncryption.ChooseFileToSave("xml Datei|*.xml", "XML exportieren", ""), builder.ToString(), False)

        End Sub

        Private ReadOnly _SaveCurrentSetupCommand As New RelayCommand(Of Boolean)(AddressOf SaveCurrentSetupExecute)

        ' ReSharper disable once InconsistentNaming
        Public ReadOnly Property SaveCurrentSetupCommand As ICommand
            Get
                Return _SaveCurrentSetupCommand
            End Get
        End Property

        ''' <summary>
        ''' Collects the current grid layout together with the settings of every counter segment. A
        ''' true parameter, or having no selected setup, stops before anything is stored.
        ''' </summary>
        Private Sub SaveCurrentSetupExecute(debugOutputOnly As Boolean)
            Dim nSetup = SetupHandler.ExtractCurrentSetup()
            For Each Segment In LibraryCounterBag.Segments
                nSetup.Stats.Items.Add(Segment.GetSettings())

            Next

            If debugOutputOnly = False AndAlso SelectedSetup IsNot Nothing Then
                ' A preset is never overwritten: the user is asked for a new name, with the preset
                ' label plus a suffix as the default answer.
                If SelectedSetup.Source = ViewLibrarySetup.Sources.Preset Then
                    Dim nName = TextInputBox.GetResult("Unter welchem Namen soll das aktuelle Tabellenlayout gespeichert werden?",
                                                        SelectedSetup.Setup.Label & "(eigenes Layout)")

                    ' An empty answer cancels saving.
                    If nName <> "" Then
                        WPFServiceLocator.UserSettings.UpdateUserSetup(nName, DirectCast(FromDescriptor, ILibraryDescriptor), nSetup)

                    End If

                Else
                    ' A setup that is not a preset is stored again under its existing label,
                    ' replacing it.
                    WPFServiceLocator.UserSettings.UpdateUserSetup(SelectedSetup.Setup.Label, DirectCast(FromDescriptor, ILibraryDescriptor), nSetup)
                End If

            End If
        End Sub

        Public CurrentSearchPattern As SearchPattern = Nothing

        Private _TextSearch As String
        Public Property TextSearch As String
            Get
                Return _TextSearch
            End Get
            Set
                ' Only an actual change of the text builds a new search pattern and starts a
                ' refresh; the refresh is not awaited.
                If [Set](Function() TextSearch, _TextSearch, Value) Then
                    CurrentSearchPattern = New SearchPattern() With {.UserProvidedSearchText = Value}
                    RefreshAsync(Nothing)
                End If
            End Set
        End Property

        Public Async Sub TriggerSearch(SearchOptions As SearchPattern) Implements ISearchable.TriggerSearch
            CurrentSearchPattern = SearchOptions
            ' Raises the change notification before refreshing, so bindings see the new pattern
            ' while the rows are being reloaded.
            RaisePropertyChanged(NameOf(CurrentSearchPattern))
            Await RefreshAsync(Nothing)
        End Sub

        ''' <summary>
        ''' Token variant: instead of filtering the grid, it collects the matching source objects
        ''' and sends them through the messenger under the given token.
        ''' </summary>
        Public Sub TriggerSearch(SearchOptions As SearchPattern, token As String) Implements ISearchable.TriggerSearch

            Dim results As New SearchCompletedEventArgs
            For Each item In Objects
                ' A positive match count counts as a hit; zero excludes the row.
                If item.SourceViewObject.Matches(SearchOptions) > 0 Then
                    results.Results.Add(New SearchResult() With {.ResultData = item.SourceViewObject})

                End If
            Next
            TodoServiceLocator.GetService(Of IMessenger)().Send(results, token)

        End Sub

        Public Sub OnRegister(service As ISearchService) Implements ISearchable.OnRegister

        End Sub

        Public Function SearchFilter(search As SearchPattern) As Predicate(Of Object) _
            Implements IDataGridPropertyProvider.SearchFilter

            Return Function(o As Object)
                       ' A missing pattern, or an object that is not a row, passes the filter;
                       ' only rows are tested against the pattern.
                       Return search Is Nothing OrElse Not TypeOf o Is LibraryRowWrapper _
                           OrElse TryCast(o, LibraryRowWrapper).Matches(search) > 0
                   End Function

        End Function

        Private _CustomFilterExpression As String = ""

        Public Property CustomFilterExpression As String
            Get
                Return _CustomFilterExpression

            End Get
            Set(value As String)
                ' A changed expression re-filters through FilterHandler, which may be another
                ' refreshable object and not this view.
                If [Set](Function() CustomFilterExpression, _CustomFilterExpression, value) Then
                    FilterHandler.RefreshAsync(Nothing)

                End If

            End Set
        End Property

        Private Function CustomFilter(subject As LibraryRowWrapper) As Boolean
            Return subject.TryFilterExpression(CustomFilterExpression)
        End Function

        Private Function SetupFilter(subject As LibraryRowWrapper) As Boolean
            ' Without an applied setup, the setup filter lets every row through.
            If AppliedSetup Is Nothing Then
                Return True

            Else
                Return subject.TryFilterExpression(AppliedSetup.FleeFilter)
            End If
        End Function


        ''' <summary>
        ''' Auto-filters are checked first and the search pattern after them. A row must pass both.
        ''' </summary>
        Private Function UserFilter(subject As LibraryRowWrapper) As Boolean
            If FilterManager.IsActive = False Then Return True

            For Each activeFilter In FilterManager.ActiveFilters.Values
                Dim val = subject.GetValue(activeFilter.SourcePath)

                ' A row with no value at a filter's path is not excluded by that filter; only a
                ' value that fails Match excludes the row.
                If val IsNot Nothing AndAlso activeFilter.Match(val.Value) = False Then
                    Return False
                End If

            Next
            If CurrentSearchPattern IsNot Nothing Then
                Return subject.Matches(CurrentSearchPattern) > 0

            Else
                Return True

            End If
        End Function

        ''' <summary>
        ''' Objects that are not rows are always hidden. The checks short-circuit in the order
        ''' setup, custom expression, then user filters.
        ''' </summary>
        Public Function Filter(o As Object) As Boolean Implements _
            IDataGridPropertyProvider.Filter

            Dim ln = TryCast(o, LibraryRowWrapper)
            If ln Is Nothing Then Return False

            Return SetupFilter(ln) AndAlso CustomFilter(ln) AndAlso UserFilter(ln)

        End Function

        Private _FilterManager As AutoFilter

        Public ReadOnly Property FilterManager As AutoFilter Implements IDataGridPropertyProvider.FilterManager
            Get
                ' Created on first access, so the auto-filter always refers to this view.
                If _FilterManager Is Nothing Then _FilterManager = New AutoFilter(Me)
                Return _FilterManager
            End Get
        End Property

        ''' <summary>
        ''' Groups the rows by the value at the field's path, as the grid's columns do.
        ''' </summary>
        Public Function GetGroupDescription(field As String) As GroupDescription Implements IDataGridPropertyProvider.GetGroupDescription
            ' Falls back to the raw field name when no grid property has that name, or when that
            ' property's label is Nothing.
            Dim label = If(GetDataGridProperties.FirstOrDefault(Function(p) p.Name = field)?.Label, field)
            Return LibraryRowAutoGroupManager.Instance.GetGroupDescription(field, label)
        End Function

        Private _StatFunctions As List(Of StatFunction)

        Public ReadOnly Property StatFunctions As IList(Of StatFunction) _
            Implements IDataGridPropertyProvider.StatFunctions
            Get
                ' Built once from the library paths and never rebuilt here. Only fields marked Sum
                ' produce a function, named "sum" plus the path, e.g. path "Amount" gives
                ' "sumAmount".
                If _StatFunctions Is Nothing Then
                    _StatFunctions = New List(Of StatFunction)
                    For Each Item In LibraryPaths

                        Select Case Item.FieldDescription.StatFunction
                            Case FieldDescriptionBase.StatFunctions.Sum
                                _StatFunctions.Add(
                                    New ObservableSumFunction("sum" & Item.Path, Item.Path))

                        End Select
                    Next

                End If

                Return _StatFunctions
            End Get
        End Property

        Private _FilterSet As Boolean = False

        ''' <summary>
        ''' Installs Filter as the object filter once, just before the first refresh, so every
        ''' refresh after that goes through it.
        ''' </summary>
        Protected Overrides Function _RefreshAsync() As Task(Of Boolean)
            If _FilterSet = False Then
                ObjectFilter = AddressOf Filter
                _FilterSet = True
            End If

            Return MyBase._RefreshAsync()

        End Function

        Protected Overrides Function _IsDirty(o As LibraryRowWrapper) As Boolean
            ' Rows without a source object count as clean.
            Return o IsNot Nothing AndAlso o.SourceViewObject IsNot Nothing AndAlso
                   o.SourceViewObject.IsDirty
        End Function

        Protected Overrides Sub _SaveNow(o As LibraryRowWrapper, avoid As HashSet(Of String))
            ' The avoid set is shared across one save pass, so a source object behind several
            ' sub-object rows is saved only once.
            If avoid.Contains(o.SourceViewObject.ID) = False Then
                avoid.Add(o.SourceViewObject.ID)

                o.SourceViewObject.Save()
            End If

        End Sub

        ''' <summary>
        ''' Loads the values of the requested columns for every row behind a progress interaction.
        ''' Requested names match either a path or a field key.
        ''' </summary>
        Public Async Function RequestPropertiesAsync(properties As IEnumerable(Of String),
                                                     Optional valueFeedback As Action(Of Object) = Nothing) As Task Implements IDataGridPropertyProvider.RequestPropertiesAsync
            ' Nothing or an empty list returns at once, without showing progress.
            If properties Is Nothing OrElse properties.Any() = False Then Return

            ' Filters lazily, so this is evaluated again by each loop below that enumerates paths.
            Dim paths = LibraryPaths.Where(Function(Path) properties.Contains(Path.Path) OrElse _
                                                                     properties.Contains(Path.FieldDescription.Key))

            ' With a feedback action, the executor collects GetValueAsync results that are handed
            ' to that action; without one, the values are only loaded.
            If valueFeedback IsNot Nothing Then
                Using interaction = AsyncInteraction(
                    ProgressInteractor.RunTasks(Of Object)("Lade zusätzliche Daten",
                                                           "Bereite zu ladende Felder vor",
                                                           valueFeedback, "database-refresh",
                                                           "Bitte haben Sie einen Moment Geduld, während weitere Daten geladen werden.",
                                                           False), Nothing)

                    Dim assertValueTask As BulkTaskExecuter(Of Object) =
                            DirectCast(DirectCast(interaction.BusyContent, ProgressInteractor).TaskExecuter,
                                       BulkTaskExecuter(Of Object))

                    ' For each matched path, one task is queued per row; rows with no value at
                    ' that path are skipped.
                    For Each pathInfo In paths

                        For Each item In Objects
                            Dim temp = item.GetValue(pathInfo)
                            If temp Is Nothing Then Continue For

                            Await assertValueTask.AddTaskAsync(temp.GetValueAsync())

                        Next
                    Next

                    Try
                        ' A failing batch is logged and not rethrown, so the caller's await
                        ' completes normally.
                        Await assertValueTask.RunAll()

                    Catch ex As Exception
                        log.Error(ex, "Error while Asserting Properties", Nothing)
                    End Try


                End Using

            Else

                Using interaction = AsyncInteraction(
                    ProgressInteractor.RunTasks("Lade zusätzliche Daten",
                                                "Bereite zu ladende Felder vor", "database-refresh",
                                                "Bitte haben Sie einen Moment Geduld, während weitere Daten geladen werden.",
                                                False), Nothing)

                    Dim assertValueTask As BulkTaskExecuter =
                            DirectCast(DirectCast(interaction.BusyContent, ProgressInteractor).TaskExecuter,
                                       BulkTaskExecuter)

                    For Each pathInfo In paths

                        For Each item In Objects
                            Dim temp = item.GetValue(pathInfo)
                            If temp Is Nothing Then Continue For

                            Await assertValueTask.AddTaskAsync(temp.LoadAsync())

                        Next
                    Next

                    Try
                        Await assertValueTask.RunAll()

                    Catch ex As Exception
                        log.Error(ex, "Error while Asserting Properties", Nothing)
                    End Try


                End Using
            End If

            ' Runs after either branch above: each matched path is queued again for every row
            ' through GetValueAsync, with the same feedback action (which may be Nothing).
            Using interaction = AsyncInteraction(
                ProgressInteractor.RunTasks(Of Object)("Lade zusätzliche Daten",
                                                       "Bereite zu ladende Felder vor",
                                                       valueFeedback, "database-refresh",
                                                       "Bitte haben Sie einen Moment Geduld, während weitere Daten geladen werden.",
                                                       False), Nothing)

                Dim assertValueTask As BulkTaskExecuter(Of Object) =
                        DirectCast(DirectCast(interaction.BusyContent, ProgressInteractor).TaskExecuter,
                                   BulkTaskExecuter(Of Object))

                For Each pathInfo In paths

                    For Each item In Objects
                        Dim temp = item.GetValue(pathInfo)
                        If temp Is Nothing Then Continue For

                        Await assertValueTask.AddTaskAsync(temp.GetValueAsync())

                    Next
                Next

                Try
                    Await assertValueTask.RunAll()

                Catch ex As Exception
                    log.Error(ex, "Error while Asserting Properties", Nothing)
                End Try


            End Using


        End Function

        Public Event SearchCompleted As ISearchable.SearchCompletedEventHandler Implements ISearchable.SearchCompleted

        Private _FilterHandler As IRefreshable

        Public Property FilterHandler As IRefreshable Implements IDataGridPropertyProvider.FilterHandler
            Get
                ' With no handler assigned, this view refreshes itself.
                If _FilterHandler Is Nothing Then
                    Return Me
                Else
                    Return _FilterHandler
                End If
            End Get
            Set(value As IRefreshable)
                _FilterHandler = value
            End Set
        End Property

        Private _SetupHandler As ILibrarySetupHandler

        Public Property SetupHandler As ILibrarySetupHandler Implements IDataGridPropertyProvider.SetupHandler
            Get
                Return _SetupHandler
            End Get
            Set(value As ILibrarySetupHandler)
                _SetupHandler = value
            End Set
        End Property


        ''' <summary>
        ''' Applies the new setup to the handler, rebuilds the counter segments from its stats, and
        ''' then forces a filter refresh, which runs even without a handler.
        ''' </summary>
        Protected Overrides Sub _OnSetupChanged()
            If SetupHandler IsNot Nothing Then

                SetupHandler.ApplySetup(AppliedSetup)

                Try
                    LibraryCounterBag.Segments.Clear()
                    For Each Stat In AppliedSetup.Stats.Items
                        ' A stat is shown only when some grid column matches its count path; stats
                        ' with no matching column are skipped.
                        Dim Prop = GetDataGridProperties.FirstOrDefault(
                            Function(p) p.MatchesPath(Stat.CountPath))

                        If Prop IsNot Nothing Then
                            Dim Prop2 As TodoDataGridItemProperty = Nothing

                            ' The sum column is optional; an empty SumPath gives a segment that
                            ' only counts.
                            If Stat.SumPath <> "" Then
                                Prop2 = GetDataGridProperties.FirstOrDefault(
                                    Function(p) p.MatchesPath(Stat.SumPath))

                            End If

                            Dim Segment = Prop.GetCountSegment(Prop2)
                            Segment.SetOptions(Stat.Options)

                            LibraryCounterBag.Segments.Add(Segment)
                        End If

                    Next

                    ' The chart area is hidden when no stat produced a segment.
                    IsChartAreaHidden = LibraryCounterBag.Segments.Count = 0

                Catch ex As Exception
                    ' A failure here leaves the segments built so far in place, and the refresh
                    ' below still runs.
                    log.Error(ex, "Error while handling Stat Setup", Nothing)


                End Try

            End If

            FilterHandler.RefreshAsync(True)
        End Sub

        Public Overrides Function GetStatItems() As IEnumerable(Of IStatSource)
            ' Excludes the main property and internal properties, so only real data columns are
            ' offered as stat sources.
            Return GetDataGridProperties.Where(
                                              Function(Item) TypeOf Item IsNot TodoDataGridItemMainProperty AndAlso
                                                             TryCast(Item, TodoInternalProperty) Is Nothing)
        End Function

        ''' <summary>
        ''' The XmlType name sets the element name under which this descriptor is serialized.
        ''' </summary>
        <XmlType("SubLibrary")>
        Public Class Descriptor
            Inherits LibraryDescriptorBase(Of ViewSubObjectLibrary)

        End Class

    End Class

End Namespace
