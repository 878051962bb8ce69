Imports System.Collections.ObjectModel
Imports System.Windows.Input
Imports System.Windows.Threading
Imports GalaSoft.MvvmLight.CommandWpf
Imports Akavache
Imports pelnevio.Common.Imaging
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.Utilities.DataModel
Imports pelnevio.Common.Utilities.InteractionChoices
Imports pelnevio.Common.Utilities.Json
Imports pelnevio.project_to_json
Imports pelnevio.todoService.BackEnd.Modules
Imports pelnevio.todoService.ChangeLogging
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Common.Enumerations
Imports pelnevio.todoService.Common.InstantObjectFactory
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.todoService.Definition
Imports pelnevio.todoService.Definition.Shared
Imports pelnevio.todoService.Enumerations
Imports pelnevio.todoService.SearchOptions
Imports pelnevio.todoService.ServiceModel
Imports pelnevio.todoService.SharedResources
Imports pelnevio.todoService.ViewModel
Imports pelnevio.UI.WPF.Common
Imports pelnevio.WPFApplicationFramework
Imports Microsoft.Win32
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports NLog
Imports Scriban

Namespace ViewModel
Public Class ViewServiceObject
    Inherits ViewServiceObjectBase
    Implements IModelWrapper, ICloneable, IJsonEditable, IDefinitionProvider, IViewModel(Of ServiceObject)

    ''' <summary>
    ''' The record's service object is the model of this view (its data is Model).
    ''' </summary>
    Private ReadOnly Property IViewModel_Model As ServiceObject Implements IViewModel(Of ServiceObject).Model
        Get
            Return Target
        End Get
    End Property

#Region "logging"

    ''' <summary>
    ''' One logger shared by all instances; every failure that this class catches and reports goes
    ''' through it.
    ''' </summary>
    Private Shared log As pelnevio.Common.Logging.LogService = New LogService(LogManager.GetCurrentClassLogger)

#End Region

#Region "verwaltung sub-views"
    ''' <summary>
    ''' The base class uses this source for the sub-view list, so children, custom cards and
    ''' attachments appear together under this object.
    ''' </summary>
    Protected Overrides Function GetChildView() As ViewServiceModelCollectionViewSourceBase
        Return New ObjectCollectionViewSource(Me)
    End Function

    Public Class ObjectCollectionViewSource
        Inherits ViewServiceModelCollectionViewSourceBase(Of ViewServiceObject)

        Public Sub New(ViewServiceModelBase As ViewServiceObject)
            MyBase.New(ViewServiceModelBase)
        End Sub

        ''' <summary>
        ''' Children come first, then the custom cards, then the attachments view as a single
        ''' trailing element; the NoAttachments flag on the definition drops that last element.
        ''' </summary>
        Protected Overrides Function _GetSource() As Object
            If _SourceProvider.Definition.ObjectFlags.HasFlag(ObjectFlags.NoAttachments) Then
                Return _SourceProvider.Children.Concat(_SourceProvider.AdditionalCards)
            Else
                Return _SourceProvider.Children.Concat(_SourceProvider.AdditionalCards).Append(_SourceProvider.Attachments)
            End If
        End Function

        ''' <summary>
        ''' Only sub-objects whose default display style is neither Hidden nor Embedded are listed,
        ''' because embedded ones are shown inside their parent instead.
        ''' </summary>
        Protected Overrides Function _Match(objectToFilter As ViewServiceModelBase) As Task(Of Boolean)
            Return Task.FromResult(objectToFilter.BaseDefinition.DefaultDisplayStyle <> SubObjectDisplayStyles.Hidden AndAlso
                                   Not objectToFilter.BaseDefinition.DefaultDisplayStyle = SubObjectDisplayStyles.Embedded)
        End Function
    End Class

#End Region

#Region "ViewMainModel-xtensions"

    Private _ViewTabs As ObservableCollection(Of ViewTabWrapper)
    Private _AdditionalTabs As IEnumerable(Of ViewCustomTab)
    Private _AdditionalCards As IEnumerable(Of ViewCustomTab)

    Public ReadOnly Property ViewTabs As ObservableCollection(Of ViewTabWrapper)
        Get
            ' Built on first access and cached, so the tab set is fixed for the lifetime of this
            ' view. The main data tab is always first, the JSON editor tab is added only for a
            ' developer login, and template tabs follow.
            If _ViewTabs Is Nothing Then
                Dim tabs As New List(Of ViewTabWrapper)({New ViewMainDataTab(Me)})
                If WPFServiceLocator.DevUserLoggedIn Then
                    tabs.Add(New ViewJsonEditorTab(Me))
                End If
                tabs.AddRange(AdditionalTabs)
                _ViewTabs = New ObservableCollection(Of ViewTabWrapper)(tabs)
            End If
            Return _ViewTabs
        End Get
    End Property


    Public ReadOnly Property AdditionalTabs() As IEnumerable(Of ViewCustomTab)
        Get
            If _AdditionalTabs Is Nothing Then

                ' Selects the custom templates that name this definition as their tab target and
                ' that the current user can access.
                Dim tabsList = WPFServiceLocator.ClientEnvironment.Templates.resource _
                .GetResources(Of CustomTemplate)(Function(t) t.AsTabFor = Definition.ID AndAlso TodoServiceLocator.Accessible(t))

                Dim resNr = New IntCounter(9999, 1)
                ' Select is deferred, so each enumeration of the cached sequence constructs new
                ' ViewCustomTab objects, and all of them draw on the one counter created here.
                _AdditionalTabs = tabsList.Select(Function(Template) New ViewCustomTab(Me, Template, resNr))
            End If
            Return _AdditionalTabs
        End Get
    End Property

    Public ReadOnly Property AdditionalCards() As IEnumerable(Of ViewCustomTab)
        Get
            If _AdditionalCards Is Nothing Then
                ' Works like AdditionalTabs, but matches templates on AsCardFor, and its counter
                ' is created with (1, 1) rather than (9999, 1); ObjectCollectionViewSource shows
                ' these cards among the children.
                Dim tabsList = WPFServiceLocator.ClientEnvironment.Templates.resource _
                .GetResources(Of CustomTemplate)(Function(t) t.AsCardFor = Definition.ID AndAlso TodoServiceLocator.Accessible(t))

                Dim resNr = New IntCounter(1, 1)
                _AdditionalCards = tabsList.Select(Function(Template) New ViewCustomTab(Me, Template, resNr))
            End If
            Return _AdditionalCards
        End Get
    End Property
#End Region

#Region "instantobject-creation"
    ''' <summary>
    ''' Builds a detached service object from an instant-object definition and optional initial
    ''' data, and wraps it in a view with a new WorkspaceContext(False) and no descriptor. Any
    ''' failure is logged and the caller receives Nothing instead of an exception.
    ''' </summary>
    Shared Function NewInstantObject(def As InstantObject, Optional data As JObject = Nothing) As ViewServiceObject
        Try
            Return New ViewServiceObject(DataModelProvider _
                                         .CreateInstantServiceObject(def.ToDefinition, data), New WorkspaceContext(False), Nothing)
        Catch ex As Exception
            log.Error(ex, "Could not create instant Object", Nothing)
        End Try
        Return Nothing
    End Function
#End Region

#Region "target"


    Public Sub New(model As ServiceObject, displayContext As WorkspaceContext, desc As ViewModelDescriptorBase)
        MyBase.New(displayContext, model.Definition, model.ID, Nothing, desc)

        _Target = model
        ' The database ID is captured from the model's current identity; OnUpdatedExternally
        ' compares incoming notifications against it, and SaveAsync replaces it after each
        ' successful save.
        _DatabaseID = model.CurrentID.DatabaseID
        Init()
    End Sub

    Private Sub Init()
        Try
            ' When the model is ready, the view subscribes to update messages keyed by the
            ' target's ID and loads the model. Otherwise it re-runs itself from the ModelReady
            ' event. Exceptions are logged and not rethrown, so a failure here leaves the view
            ' without a model.
            If _Target.IsModelReady Then
                WPFServiceLocator.Messenger _
                                 .Register(Of DatabaseObjectIdentity)(Me, Target.ID, AddressOf OnUpdatedExternally)

                SetModel(_Target.GetModel)
            Else
                AddHandler _Target.ModelReady, AddressOf CallInit
            End If
        Catch ex As Exception
            log.Error(ex, "Error in ViewServiceObject constructor", Nothing)
        End Try

    End Sub

    Private Sub CallInit(sender As Object, e As EventArgs)
        ' The handler detaches before re-running Init, so a second ModelReady event cannot
        ' register the messenger subscription twice.
        RemoveHandler _Target.ModelReady, AddressOf CallInit
        Init()
    End Sub


    Public ReadOnly Property Target() As ServiceObject

#End Region

#Region "model"

    Private Sub _ModelReady(sender As Object, e As EventArgs)
        ' This handler detaches itself before loading, so each subscription loads the model once.
        RemoveHandler _Target.ModelReady, AddressOf _ModelReady
        SetModel(_Target.GetModel)
    End Sub

    Private ReadOnly Property IModelWrapper_Model As Object Implements IModelWrapper.Model
        Get
            Return Model
        End Get
    End Property

    ''' <summary>
    ''' Every model replacement passes through here: the JSON text for the editor is re-captured,
    ''' and the display name and ObjectInfo bindings are refreshed from the new model.
    ''' </summary>
    Public Sub SetModel(model As TodoObjectModel)
        Me.Model = model
        _ModelJson = Me.Model.GetJSON
        RaisePropertyChanged("Model")
        ResetDisplayName()
        ' ObjectInfo builds a new instance on each read, so raising this change makes bindings
        ' fetch a fresh one.
        RaisePropertyChanged(Function() ObjectInfo)
    End Sub

    Public ReadOnly Property ObjectInfo As ObjectInformation
        Get
            Return New ObjectInformation(Me)
        End Get
    End Property

    ''' <summary>
    ''' A thin adapter for binding that stores no values; each property reads the owning view or its
    ''' Target at the moment it is accessed.
    ''' </summary>
    Public Class ObjectInformation

        Public Sub New(viewServiceObject As ViewServiceObject)
            Me._viewServiceObject = viewServiceObject
        End Sub

        Private _viewServiceObject As ViewServiceObject


        Public ReadOnly Property ChangeName As String
            Get
                Return _viewServiceObject.TodoUser.UserName
            End Get
        End Property

        Public ReadOnly Property ChangeDate As Date
            Get
                ' The stored timestamp is in Java epoch form and is converted to a Date on each
                ' read.
                Return _viewServiceObject.Target.MetaInfo.Timestamp.JavaTimeStampToDateTime
            End Get
        End Property

        Public ReadOnly Property DocumentID As String
            Get
                Return _viewServiceObject.ID
            End Get
        End Property

        Public ReadOnly Property DatabaseID As String
            Get
                Return _viewServiceObject.DatabaseID
            End Get
        End Property

        Public ReadOnly Property ViewModelID As String
            Get
                Return _viewServiceObject.UniqID
            End Get
        End Property

        Public ReadOnly Property IsCreatedByUser As Boolean
            Get
                Return _viewServiceObject.Target.MadeByCurrentUser
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Returns whatever Model.SetValue reports. Unlike AddSubObject, this method does not call
    ''' SetDirty itself.
    ''' </summary>
    Public Function SetModelValue(Of T)(path As String, value As T) As Boolean
        If Model.SetValue(path, value) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Marks the view dirty on every call, whatever the result, and returns the string produced by
    ''' Model.AddSubObject.
    ''' </summary>
    Public Function AddSubObject(path As String, value As JObject) As String
        Dim result = Model.AddSubObject(path, value)
        SetDirty()
        Return result
    End Function


    Private Sub OnUpdatedExternally(obj As DatabaseObjectIdentity)
        ' A notification carrying the same database ID that this view already holds, such as the
        ' ID that SaveAsync just stored, is ignored. Any other ID reloads Model from Target and
        ' clears IsDirty, which discards local edits.
        If obj.DatabaseID <> _DatabaseID Then

            log.Debug($"Detected change for UID{UniqID} -> DBID{obj.DatabaseID} ", Nothing)

            SetModel(Target.GetModel)
            IsDirty = False
        End If
    End Sub

#End Region

#Region "DB-Handling"
    Public ReadOnly Property DatabaseID As String = ""

    ''' <summary>
    ''' Fetches a fresh copy of the object by document ID; NewObjectLoaded then swaps it into the
    ''' container.
    ''' </summary>
    Protected Overrides Sub ResolveOutdatedExecute()
        TodoServiceLocator.CustomerObjects.GetItemAsync(ID).ContinueWith(AddressOf NewObjectLoaded)
    End Sub

    Private Sub NewObjectLoaded(obj As Task(Of ServiceObject))
        ' Faulted loads are dropped. On success the container first receives a ViewFallback and
        ' then a new view over the loaded object with the same context and descriptor, and this
        ' instance disposes itself after being replaced.
        If obj.IsCompleted AndAlso Not obj.IsFaulted Then
            Container.ViewModel = New ViewFallback(Nothing)
            Container.ViewModel = New ViewServiceObject(obj.Result, WorkspaceContext, FromDescriptor)
            Me.Dispose()
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Holds the JSON text of the model as captured by SetModel, or the text last passed to
    ''' SaveJson; the JSON editor reads and writes it through JsonSource.
    ''' </summary>
    Private _ModelJson As String = ""

    Public Property JsonSource As String Implements IJsonEditable.JsonSource
        Get
            Return _ModelJson
        End Get
        Set(value As String)
            _ModelJson = value
        End Set
    End Property

    Public ReadOnly Property ModelXML As String
        Get
            ' Json.NET's DeserializeXmlNode without a root name needs JSON whose top level has
            ' exactly one property, and it throws otherwise.
            Return JsonConvert.DeserializeXmlNode(JsonSource).OuterXml
        End Get
    End Property

#Region "Attachments"

    Private _Attachments As ViewDocumentAttachments

    Public ReadOnly Property Attachments As ViewDocumentAttachments
        Get
            ' Built lazily. If the constructor throws, the exception is swallowed and Nothing is
            ' returned, so the next access tries again.
            If _Attachments Is Nothing Then
                Try
                    _Attachments = New ViewDocumentAttachments(Target.ID,
                                                           TodoServiceLocator.CustomerDB,
                                                           WPFServiceLocator.ServiceObjectAttachments,
                                                           Me)
                Catch ex As Exception

                End Try
            End If
            Return _Attachments
        End Get
    End Property
#End Region

#Region "change-info"

    Private _ChangeDate As ObservableValueBase(Of Date)

    Public ReadOnly Property ChangeDate As ObservableValueBase(Of Date)
        Get
            If _ChangeDate Is Nothing Then
                ' Without a target, a new StaticValue holding Date.MinValue is returned and
                ' nothing is cached, so a later access after the target is set can still build the
                ' live value.
                If _Target IsNot Nothing Then
                    ' The lambda reads the target's metadata whenever it is evaluated, so the
                    ' value reflects the current timestamp and not the one present at creation.
                    _ChangeDate = New ObservableValueLambda(Of Date)(Function() _Target.MetaInfo.Timestamp.JavaTimeStampToDateTime)
                Else
                    Return New StaticValue(Of Date)(Date.MinValue)
                End If
            End If
            Return _ChangeDate
        End Get
    End Property

    Private _TodoUser As UserShell
    Public ReadOnly Property TodoUser As UserShell
        Get
            If _TodoUser Is Nothing Then
                Try
                    ' First throws when no known user has the stamp's user ID. The fallback then
                    ' creates a shell that uses that ID as both its ID and its name, and caches it
                    ' like a found user.
                    _TodoUser = WPFServiceLocator.AvailableEMails.First(Function(u) u.ID = Target.MetaInfo.Stamp.UserID)
                Catch ex As Exception
                    _TodoUser = New UserShell(_Target.MetaInfo.Stamp.UserID, _Target.MetaInfo.Stamp.UserID, "")
                End Try
            End If
            Return _TodoUser

        End Get
    End Property


#End Region


#Region "interactive scripting"

    Public Async Function ExecuteUserCommandAsync(
         sourceProperty As ViewServiceProperty, cmd As DefinitionCommand) As Task(Of Boolean)

        ' Dispatches on the concrete command type: export commands start the document exporter,
        ' script commands run against this view, and any other command type returns False.
        If TypeOf cmd Is DefinitionExportDocumentCommand Then
            Return Await StartDocumentExporter(DirectCast(cmd, DefinitionExportDocumentCommand))
        ElseIf TypeOf cmd Is DefinitionScriptCommand Then
            ' The script's result is ignored; after the run completes the method reports True.
            Dim Result = Await WPFServiceLocator.ClientEnvironment _
                        .Script.Resource _
                        .Engine.RunAsync(Of ViewServiceObject)(Me, DirectCast(cmd, DefinitionScriptCommand).Script)
            Return True
        End If


        Return False
    End Function

#End Region

#Region "WordDocumentGeneration"


    Public Async Function StartDocumentExporter(cmd As DefinitionExportDocumentCommand) As Task(Of Boolean)
        Dim WordGenerator As WordTemplateCreator

        ' With a recipients source, the named property is loaded and its value must be a sequence
        ' of ViewServiceObject, so one document set is produced per recipient. Any failure,
        ' including a cast that does not fit, is logged and returns False. Without a source, this
        ' object is the only recipient.
        If cmd.RecipientsSource <> "" Then
            Try
                Dim Recipients = PropertyValue(cmd.RecipientsSource)
                Await Recipients.LoadAsync
                WordGenerator = New WordTemplateCreator(DirectCast(Recipients.Value, IEnumerable(Of ViewServiceObject)), Me)
            Catch ex As Exception
                log.Warn(ex, "Fehler beim Start des DocumentExporters", Nothing)
                Return False
            End Try
        Else
            WordGenerator = New WordTemplateCreator({Me}, Me)
        End If

        ' A named template fixes the selection and stops the user from choosing another. If that
        ' template cannot be found, the method returns False before the generator is shown.
        ' Without a name, the user picks the template.
        If Not (cmd.TemplateShortName = "") Then
            Dim Attachment = Await WPFServiceLocator.TemplateAttachments.GetTemplate(cmd.TemplateShortName)

            WordGenerator.SelectedAttachment = Attachment
            WordGenerator.UserCanChooseTemplate = False
            If Attachment Is Nothing Then Return False
        Else
            WordGenerator.UserCanChooseTemplate = True
        End If

        WPFServiceLocator.CallIntoView(WordGenerator)

        Return True
    End Function


    Public ReadOnly Property OpenInWordCommand As ICommand = New RelayCommand(Of String)(AddressOf OpenInWordCommandExecute)

    ''' <summary>
    ''' Renders a DocX file from the template short name passed as the command parameter and opens
    ''' it; exceptions are shown to the user as a toast instead of being thrown.
    ''' </summary>
    Private Async Sub OpenInWordCommandExecute(obj As String)
        Try
            Dim tmpFileName = Await RenderDocument(obj)
            FileHelper.TryOpen(tmpFileName)
        Catch ex As Exception
            WPFServiceLocator.NotifyUser("Fehler beim erstellen des Word-Dokuments:" + ex.Message, "_ToastNotification")
        End Try
    End Sub

#Region "Rendering"

    Public Async Function RenderDocument(templateShortName As String, Optional asPDF As Boolean = False) As Task(Of String)
        Dim attachmentObj = WPFServiceLocator.TemplateAttachments.AttachmentList
        Dim d = WPFServiceLocator.TemplateAttachments.AttachmentList.Value

        ' Waits, with a limit of 2000, for the template list to finish loading before searching
        ' it.
        Await attachmentObj.WaitUntilLoaded(2000)

        ' First throws when no template has the given short name, and that exception reaches the
        ' caller.
        Dim template = attachmentObj.Value.First(Function(a) DirectCast(a, ViewTemplate).TemplateInfo.ShortName = templateShortName)
        If template IsNot Nothing Then
            Return Await RenderDocument(DirectCast(template, ViewTemplate), asPDF)
        Else
            Return ""
        End If
    End Function

    Public Async Function RenderDocument(fromTemplate As ViewTemplate, Optional asPDF As Boolean = False) As Task(Of String)
        Try
            Dim generationResult As ViewWordDocumentGeneratorBase(Of ViewServiceObject).GenerationResultWrapper
            ' The job renders only this object, into the temp directory, using the template's
            ' Scriban init script.
            Dim GenerationJob = New WordTemplateCreator({Me})
            GenerationJob.LocalTemplatePath = Await fromTemplate.Target.Fetch()

            GenerationJob.OutputDirectory = FileHelper.GetTempPath()
            GenerationJob.InitScript = fromTemplate.TemplateInfo.ScribanInit

            Dim outPutFile As String

            If asPDF Then
                GenerationJob.OutputFormat = ViewWordDocumentGeneratorBase(Of ViewServiceObject).OutputFormats.PDF
            Else
                GenerationJob.OutputFormat = ViewWordDocumentGeneratorBase(Of ViewServiceObject).OutputFormats.DocX
            End If

            ' A new GUID as the file name keeps repeated renders of the same template from
            ' overwriting each other in the shared temp directory.
            GenerationJob.TargetFilename = Guid.NewGuid.ToString

            generationResult = Await GenerationJob.GenerateNow

            ' Only the first generated file of the requested format is returned, which matches the
            ' single-object job created above.
            If asPDF Then
                outPutFile = generationResult.GeneratedPDFFiles(0)
            Else
                outPutFile = generationResult.GeneratedDocXFiles(0)
            End If


            ' Waits 400 milliseconds before returning the path.
            Await Task.Delay(400)

            Return outPutFile
        Catch ex As Exception

        End Try
        ' Reached only when any step above throws; callers receive an empty path instead of an
        ' exception.
        Return ""
    End Function
#End Region
#End Region

#Region "scripting"

    Private Function _Editing() As Boolean
        ' The Create mode counts as editing as well as Edit, so IsInEditMode is True while a new
        ' object is being filled in.
        Return DisplayMode = DisplayModes.Edit Or DisplayMode = DisplayModes.Create
    End Function

    Public Overrides Sub _OnDisplayModeChanged(newDisplayMode As DisplayModes)
        MyBase._OnDisplayModeChanged(newDisplayMode)
        ' IsInEditMode is computed from DisplayMode, so it has to be raised by hand whenever the
        ' mode changes.
        RaisePropertyChanged(Function() IsInEditMode)
    End Sub

    Public ReadOnly Property IsInEditMode As Boolean
        Get
            Return _Editing()
        End Get
    End Property

    Public ReadOnly Property RunScriptOnModel As ICommand _
        = New RelayCommand(Of String)(Sub(script) ExecuteScriptOnModel(script))

    ''' <summary>
    ''' Unlike script commands, which receive this view, this script runs against the data model
    ''' directly, and OnModelChanged(False) then signals the change.
    ''' </summary>
    Private Async Sub ExecuteScriptOnModel(script As String)
        Await WPFServiceLocator.ClientEnvironment _
            .Script.Resource _
            .Engine.RunAsync(Model, script)
        OnModelChanged(False)
    End Sub

    Public ReadOnly Property DuplicateCommand As RelayCommand = New RelayCommand(AddressOf DuplicateExecute)

    ''' <summary>
    ''' MakeDuplicate is not awaited, so any exception it raises stays in the returned task.
    ''' </summary>
    Private Sub DuplicateExecute()
        MakeDuplicate()
    End Sub

    ''' <summary>
    ''' Copies the current model data, including unsaved edits, into a new stored object of the same
    ''' definition and opens its view in Edit mode. Open popups are closed first.
    ''' </summary>
    Private Async Function MakeDuplicate() As Task
        WPFServiceLocator.CloseAllPopups()
        Dim data = Model.GetJObject(Nothing)
        Dim newModel = Await TodoServiceLocator.CustomerObjects.CreateNewAsync(Definition.ID, data)

        Dim newView = Await TodoServiceLocator.ViewModelFactory.CreateNewAsync(newModel)
        newView.DisplayMode = DisplayModes.Edit

        WPFServiceLocator.CallIntoView(newView)
    End Function

    Public ReadOnly Property SwitchDisplayModeCommand As RelayCommand(Of DisplayModes) _
        = New RelayCommand(Of DisplayModes)(AddressOf SwitchDisplayModeExecute, AddressOf SwitchDisplayModeCanExecute)

    ''' <summary>
    ''' Disables the command for the mode that is already active.
    ''' </summary>
    Private Function SwitchDisplayModeCanExecute(newMode As DisplayModes) As Boolean
        Return DisplayMode <> newMode
    End Function

    Private Async Sub SwitchDisplayModeExecute(newMode As DisplayModes)
        If DisplayMode = newMode Then Return
        ' Leaving Edit with unsaved changes requires a Yes answer. Yes reloads Model from Target
        ' and clears IsDirty; any other answer keeps the current mode and the edits. Other
        ' switches happen directly.
        If DisplayMode = DisplayModes.Edit AndAlso IsDirty Then
            Dim result = Await WaitForInteraction(MessageboxInteractor.YesNo("Ungespeicherte Änderungen", "file-undo", "Möchten Sie die Bearbeitung beenden und alle Änderungen verwerfen?"))
            If result.ID <> InteractionChoice.Yes.ID Then Return
            SetModel(Target.GetModel())
            DisplayMode = newMode
            IsDirty = False
        End If
        DisplayMode = newMode
    End Sub

    Public ReadOnly Property OpenAndViewCommand As RelayCommand = New RelayCommand(Sub() ExecuteViewCommand2(False))
    Public ReadOnly Property OpenAndEditCommand As RelayCommand = New RelayCommand(Sub() ExecuteViewCommand2(True))

    Public ReadOnly Property IsReadOnly As Boolean
        Get
            Return Definition.ObjectFlags.HasFlag(ObjectFlags.ReadOnly)
        End Get
    End Property

    Public ReadOnly Property ViewCommand As RelayCommand(Of Boolean) = New RelayCommand(Of Boolean)(AddressOf ExecuteViewCommand2)

    ''' <summary>
    ''' Opens a clone over the same Target in the requested mode, so this view keeps its own mode
    ''' and state.
    ''' </summary>
    Private Sub ExecuteViewCommand2(edit As Boolean)
        Dim viewCopy = DirectCast(Me.Clone(), ViewServiceObject)

        If edit Then

            viewCopy.DisplayMode = DisplayModes.Edit
        Else
            viewCopy.DisplayMode = DisplayModes.View
        End If
        WPFServiceLocator.CallIntoView(viewCopy)
    End Sub
#End Region

#Region "Draft"


    Private _DraftTimer As DispatcherTimer
    Private ReadOnly Property DraftTimer As DispatcherTimer
        Get
            If _DraftTimer Is Nothing Then
                ' Created on first use with a 10-second interval and disabled; it ticks only after
                ' IsAutoSaveDraftEnabled is set to True.
                _DraftTimer = New DispatcherTimer() With {.Interval = TimeSpan.FromSeconds(10), .IsEnabled = False}
            End If
            Return _DraftTimer
        End Get
    End Property

    Private _LastDraftSave As Date = Date.MinValue

    Public Property LastDraftSave As Date
        Get
            Return _LastDraftSave
        End Get
        Set(value As Date)
            [Set](Function() LastDraftSave, _LastDraftSave, value)
        End Set
    End Property

    ''' <summary>
    ''' LastDraftSave is set when SaveDraft starts a save, not when that save finishes, and not when
    ''' the model matches the last draft.
    ''' </summary>
    Private Sub OnDraftTimerElapsed(sender As Object, e As EventArgs)
        If IsAutoSaveDraftEnabled AndAlso SaveDraft() Then
            LastDraftSave = Now
        End If
    End Sub

    Public Property IsAutoSaveDraftEnabled As Boolean
        Get
            Return DraftTimer.IsEnabled
        End Get
        Set(value As Boolean)
            ' The comparison guard makes sure the Tick handler is attached at most once; setting
            ' the current value again does nothing.
            If value <> DraftTimer.IsEnabled Then
                DraftTimer.IsEnabled = value
                If value Then
                    AddHandler DraftTimer.Tick, AddressOf OnDraftTimerElapsed
                Else
                    RemoveHandler DraftTimer.Tick, AddressOf OnDraftTimerElapsed
                End If
            End If
        End Set
    End Property

    Public ReadOnly Property SaveDraftCommand As ICommand = New RelayCommand(Sub() SaveDraft())

    Public ReadOnly Property LastDraft As JToken

    ''' <summary>
    ''' Returns True when a draft save was started and False when the model deep-equals the last
    ''' stored draft. The draft is written from a copy of the target's document updated with Model,
    ''' so Target itself is left unchanged.
    ''' </summary>
    Public Function SaveDraft() As Boolean
        If LastDraft Is Nothing OrElse Not JToken.DeepEquals(LastDraft, Model.GetJObject(Nothing)) Then
            Dim workingDBO = New ServiceObject(Definition, TodoServiceLocator.ModelProvider)
            workingDBO.SetDoc(Target.ToDoc)
            workingDBO.Update(Model)
            ' The snapshot is taken before the asynchronous save, so edits made while the save
            ' runs still count as changes on the next tick.
            Dim draftSnapshot = Model.GetJObject(Nothing).DeepClone
            ' The continuation records the snapshot only when the save succeeded and returned no
            ' "#"-prefixed error. It runs on the caller's synchronization context, so SaveDraft
            ' must be called from a thread that has one, such as the UI thread; otherwise
            ' FromCurrentSynchronizationContext throws.
            TodoServiceLocator.CustomerObjects.Save(workingDBO, DocumentStati.Draft).ContinueWith(
                Sub(t)
                    If t.IsFaulted Then
                        log.Warn(t.Exception, "Fehler beim Speichern des Entwurfs", Nothing)
                    ElseIf Not t.IsCanceled AndAlso Not t.Result.StartsWith("#") Then
                        [Set](Function() LastDraft, _LastDraft, draftSnapshot)
                    End If
                End Sub, TaskScheduler.FromCurrentSynchronizationContext)
            Return True
        End If
        Return False
    End Function

#End Region

#Region "Commit"
    Public ReadOnly Property CommitCommand As RelayCommand(Of Integer) = New RelayCommand(Of Integer)(AddressOf CommitExecute)

    Public Sub Save()
        ' The returned task is not awaited, so this call returns before the save completes.
        SaveAsync(Model)
    End Sub
    ''' <summary>
    ''' Pushes the given model, or Model by default, into Target and saves it as the current version
    ''' only when Target.Update returns True. It returns the database ID that is held after the
    ''' attempt, which is the previous ID when the save failed or was skipped.
    ''' </summary>
    Friend Async Function SaveAsync(Optional fromModel As TodoObjectModel = Nothing) As Task(Of String)
        If fromModel Is Nothing Then fromModel = Model
        If Target.Update(fromModel) Then
            Dim result = Await TodoServiceLocator.CustomerObjects.Save(Target, DocumentStati.Current)
            Await DisplayName.RefreshAsync

            ' On success the returned ID is stored and the saved state becomes the last draft, so
            ' the next draft tick skips an unchanged model. A "#" result is shown to the user with
            ' the marker removed.
            If Not result.StartsWith("#") Then
                [Set](Function() DatabaseID, _DatabaseID, result)
                [Set](Function() LastDraft, _LastDraft, Target.GetModel.GetJObject(Nothing).DeepClone)
                IsDirty = False
            Else
                WPFServiceLocator.NotifyUser("Fehler beim Speichern: " +
                                             result.Substring(1), "_ToastNotification")
            End If
        End If
        Return _DatabaseID
    End Function

    Private Async Sub CommitExecute(thenWhat As Integer)
        Using AsyncInteraction(ViewBlocker.Save, Nothing)
            Await SaveAsync()
            ' A value of 1 only saves; any larger value also closes the view once SaveAsync
            ' returns.
            If thenWhat > 1 Then
                OnClosed()
            End If
        End Using
    End Sub

    ''' <summary>
    ''' The model edited as JSON (SaveJson), which SaveDirectlyFromJSONExecute saves.
    ''' </summary>
    Private _EditedModel As TodoObjectModel

    ''' <summary>
    ''' Saves the model built from edited JSON instead of Model while the view is blocked for
    ''' saving; nothing happens if no edited model exists.
    ''' </summary>
    Private Async Sub SaveDirectlyFromJSONExecute()

        If _EditedModel IsNot Nothing Then
            Using AsyncInteraction(ViewBlocker.Save, Nothing)
                Await SaveAsync(_EditedModel)
            End Using
        End If

    End Sub

#End Region

#Region "deletion"

    Public ReadOnly Property DeleteCommand As ICommand = New RelayCommand(AddressOf _AskForDelete)

    Private ReadOnly Property IDefinitionProvider_Definition() As DefinitionBase _
                             Implements IDefinitionProvider.Definition
        Get
            Return Definition
        End Get
    End Property

    ''' <summary>
    ''' On confirmation, IsDirty is cleared first so closing does not prompt to save. The target is
    ''' then marked as Deleting, the view closes, and a Deleted message with the current identity
    ''' and the customer database ID goes out.
    ''' </summary>
    Private Async Sub _AskForDelete()
        Dim r = Await MessageboxInteractor.ConfirmDelete(Me, "")

        If r Then
            IsDirty = False
            Target.SetDataState(DBItemMessages.DataStates.Deleting)
            OnClosed()
            DBItemMessages.Deleted.Send(Target.CurrentID, {TodoServiceLocator.CustomerDB.ID})
        End If

    End Sub
#End Region

#Region "matching"

    ''' <summary>
    ''' Scores 1 for a display name match and 0 otherwise; exceptions while matching are logged and
    ''' score 0.
    ''' </summary>
    Public Function MatchDisplayName(search As SearchPattern) As Double
        Try
            If search.MatchUserText(CStr(DisplayName.Value)) Then
                Return 1
            End If
        Catch ex As Exception
            log.Warn(ex, "Error while Matching DisplayName", Nothing)
        End Try
        Return 0
    End Function

    Protected Overrides Function Match(pattern As SearchPattern) As Double
        If pattern.SearchOptions.SearchType = SearchOptionsBase.SearchTypes.DisplayName Then
            Return MatchDisplayName(pattern)
        ElseIf pattern.SearchOptions.SearchType = SearchOptionsBase.SearchTypes.LocalSearch Then
            ' A local search scores 1 as soon as any child scores above 0, so a single matching
            ' child is enough.
            For Each c In Children
                If c.Matches(pattern) > 0 Then Return 1
            Next
            Return 0
        Else
            Return MyBase.Match(pattern)
        End If
    End Function
#End Region

#Region "path-handling"

    ''' <summary>
    ''' The document ID forms this view's segment in path lookups.
    ''' </summary>
    Protected Overrides Function _PathSegment() As String
        Return MyBase.ID
    End Function

#End Region

#Region "cloning"

    ''' <summary>
    ''' The clone wraps the same Target instance with the same context and descriptor, and it runs
    ''' its own Init, so it registers its own update subscription and loads its model from Target.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Return New ViewServiceObject(Target, WorkspaceContext, FromDescriptor)
    End Function

#End Region
#Region "subobject-access"

    Protected Overloads Overrides Function MyChild(path As String) As ViewServiceModelBase
        Return GetChildByPath(path)

    End Function

    Public Overrides Function ToString() As String
        Return CStr(DisplayName.Value)
    End Function

    ''' <summary>
    ''' Takes a comma-separated list of definition IDs; for example, "a, b" looks up the group for
    ''' "a" and then the group for "b". Groups that are found are returned in input order and
    ''' missing ones are skipped. An exception is logged, and the groups collected up to that point
    ''' are still returned.
    ''' </summary>
    Default Public ReadOnly Property ContentGroups(definitionIDs As String) As IEnumerable(Of ViewServiceContentGroup)
        Get
            Dim ret = New List(Of ViewServiceContentGroup)
            Try
                For Each defID In definitionIDs.SplitAndTrim(",", False)
                    Dim c = FindChildByPredicate(Of ViewServiceContentGroup)(Function(cg) cg.Definition.ID = defID)
                    If c IsNot Nothing Then ret.Add(c)
                Next
            Catch ex As Exception
                log.Warn(ex, $"Getting ContentGroups {definitionIDs}", Nothing)
            End Try
            Return ret
        End Get
    End Property
#End Region

#Region "ContentGroups"

    Public Overrides Function GetRootContentGroup() As RootContentGroup
        Return New RootContentGroup(Me)

    End Function
#End Region
#Region "Serialization"
    ''' <summary>
    ''' Parse errors in the new JSON return False. Otherwise the save is started without being
    ''' awaited and True is returned, so a later save failure does not change the result. The raw
    ''' text is stored before parsing, so JsonSource shows it even when parsing fails.
    ''' </summary>
    Public Function SaveJson(newJSON As String) As Boolean Implements IJsonEditable.SaveJson
        Try
            _ModelJson = newJSON
            _EditedModel = New TodoObjectModel(newJSON)
            SaveDirectlyFromJSONExecute()
        Catch ex As Exception

            Return False
        End Try
        Return True
    End Function

#End Region

#Region "IsDirty"

    ''' <summary>
    ''' Cancel keeps the view open. Yes waits for the save, and No reverts to Target's model; in
    ''' both cases the base class has the final say on closing.
    ''' </summary>
    Public Overrides Async Function CanCloseAsync() As Task(Of Boolean)
        If IsDirty Then

            Dim result = Await WaitForInteraction(MessageboxInteractor.YesNoCancel(
                                                  "Ungespeicherte Änderungen",
                                                   "alert-circle-outline",
                                                   "Möchten Sie die Änderungen speichern?"))
            Select Case result.ID
                Case InteractionChoice.Cancel.ID
                    Return False
                Case InteractionChoice.Yes.ID
                    Await SaveAsync()
                Case InteractionChoice.No.ID
                    UndoChanges()
            End Select
        End If

        Return Await MyBase.CanCloseAsync
    End Function
    ''' <summary>
    ''' Reloads Model from Target only when there are unsaved changes, and returns whether anything
    ''' was reverted.
    ''' </summary>
    Protected Overrides Function _UndoChanges() As Boolean
        If IsDirty Then
            SetModel(Target.GetModel)
            IsDirty = False
            Return True
        End If
        Return False
    End Function
#End Region

#Region "objectID"
    ''' <summary>
    ''' Only a DatabaseObjectIdentity can match, and it is compared by document ID alone; Nothing or
    ''' any other type gives False.
    ''' </summary>
    Public Overrides Function MatchID(id As Object) As Boolean
        If id Is Nothing Then
            Return False
        Else
            Dim objID = TryCast(id, DatabaseObjectIdentity)
            If objID IsNot Nothing Then
                Return objID.DocumentID = Me.ID
            End If
        End If
        Return False
    End Function
#End Region

#Region "confirmation"

    Public Overrides Async Sub _GetConfirmation(subject As Object, callback As IConfirmer.ConfirmationCallback)
        Await MessageboxInteractor.Confirm(Me, subject, callback)


    End Sub
#End Region

#Region "dispose"
    Protected Overrides Sub _Dispose()
        ' Turning autosave off stops the timer and detaches its Tick handler before base disposal.
        ' The check avoids creating a timer only to disable it.
        If _DraftTimer IsNot Nothing Then IsAutoSaveDraftEnabled = False
        MyBase._Dispose()
    End Sub
#End Region

#Region "Export"

    Public Overrides Function GetXElements(options As XMLExportOptions) As IEnumerable(Of XElement)
        Return _GetXElements(options)
    End Function

    Public Function ToXml(options As XMLExportOptions) As String
        ' Returns the first exported element as text; First throws when the export yields no
        ' elements.
        Return GetXElements(options).First.ToString
    End Function

#End Region
End Class

End Namespace
