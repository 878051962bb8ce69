Imports pelnevio.todoService.WPFFramework.ViewModel
Imports pelnevio.todoService.Common
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities
Imports System.Collections.ObjectModel
Imports System.Environment
Imports System.IO
Imports System.Net.Http
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Input
Imports GalaSoft.MvvmLight.CommandWpf
Imports GalaSoft.MvvmLight.Threading
Imports pelnevio.todoService.WebClient
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.todoService.DBAccess
Imports pelnevio.todoService.ServiceModel
Imports pelnevio.todoService.Definition
Imports pelnevio.todoService.Syrenia
Imports pelnevio.todoService.Behaviors
Imports System.Configuration
Imports pelnevio.Common.WPFControls
Imports pelnevio.Common.DBAccess
Imports pelnevio.todoService.ViewModel
Imports Newtonsoft.Json.Linq
Imports pelnevio.todoService.WebClient.TodoConnectClient
Imports Utilities = pelnevio.Common.Utilities
Imports WPFControls = pelnevio.Common.WPFControls

Partial Public Class WPFServiceLocator
    Inherits TodoServiceLocator
    Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger)


    ''' <summary>
    ''' Callbacks run by ShutdownExecute, in the order they were added.
    ''' </summary>
    Public Shared ShutdownActions As New List(Of Action)
    ''' <summary>
    ''' Runs every registered shutdown action even if earlier ones throw. The actions must not add
    ''' to or remove from ShutdownActions, because changing a List during For Each raises an
    ''' exception outside the Try.
    ''' </summary>
    Public Shared Sub ShutdownExecute()
        For Each Action In ShutdownActions
            Try
                Action.Invoke()
            Catch e As Exception
                ' One failing action is only logged, so the rest still get their chance to clean
                ' up.
                log.Error(e, "Custom ShutdownAction")
            End Try
        Next
    End Sub

    Private Shared _Toaster As Toaster

    ''' <summary>
    ''' Gives Nothing instead of throwing when CustomerDB cannot be resolved, for example before a
    ''' project session exists.
    ''' </summary>
    Public Shared ReadOnly Property LocalCacheStatus As CacheStatus
        Get
            Try
                Return GetService(Of CustomerDB).CacheStatus
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property


    Public Shared DumpDefinitionCommand As ICommand = New RelayCommand(Of DefinitionWithItems)(AddressOf DumpDefinitionExecute)
    Private Shared Sub DumpDefinitionExecute(obj As DefinitionWithItems)

    End Sub

    Private Shared _RemoteDesktop As ViewModel.ViewRemoteDesktop
    ''' <summary>
    ''' Created on first read and reused afterwards; the instance is never replaced.
    ''' </summary>
    Public Shared ReadOnly Property RemoteDesktop As ViewModel.ViewRemoteDesktop
        Get
            If _RemoteDesktop Is Nothing Then
                _RemoteDesktop = New ViewModel.ViewRemoteDesktop()
            End If
            Return _RemoteDesktop
        End Get
    End Property

    Private Shared _ClientEnvironment As WPFEnvironment
    Private Shared _UserSettings As UserSettings
    Private Shared _ProjectSettings As ProjectSettings

    Private Shared _IsInDeveloperMode As Boolean = False
    Public Shared ReadOnly Property Messenger As GalaSoft.MvvmLight.Messaging.IMessenger
        Get
            Return GetService(Of GalaSoft.MvvmLight.Messaging.IMessenger)()
        End Get
    End Property

    ''' <summary>
    ''' Sends the text as a UserNotification on the messenger under the given token, so only
    ''' recipients registered for that token receive it.
    ''' </summary>
    Public Shared Sub NotifyUser(msg As String, Optional token As String = "_ToastNotification")
        Messenger.Send(Of UserNotification)(New UserNotification(msg), token)
    End Sub

    Public Shared ReadOnly Property CustomerObjects As ServiceObjectCache
        Get
            Return GetService(Of ServiceObjectCache)()
        End Get
    End Property


    ''' <summary>
    ''' Returns how many template attachments had their local copy deleted, or -1 if enumerating or
    ''' deleting throws. Items processed before the failure have already been deleted. Each item's
    ''' DeleteLocal result is logged next to its original filename.
    ''' </summary>
    Public Shared Function ClearAttachmentCache() As Integer
        Try
            Dim retVal As Integer = 0
            For Each item In TemplateAttachments.AttachmentList.Value
                Dim msg As String = item.Target.OriginalFilename & ": " & item.Target.DeleteLocal().ToString
                log.Debug(msg)
                retVal += 1
            Next
            Return retVal
        Catch ex As Exception

            Return -1
        End Try
    End Function

    ''' <summary>
    ''' True for one fixed developer account or any user with the "debug" role. It stays False when
    ''' there is no session or user to check. It is independent of the IsInDeveloperMode flag.
    ''' </summary>
    Public Shared ReadOnly Property DevUserLoggedIn As Boolean
        Get
            Try
                Return SessionContext.User.UserEmail = "debugging@vendor.example" OrElse SessionContext.User.CheckRole("debug")
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds the BehaviorBase lookup stack from scratch. It reads _ClientEnvironment directly,
    ''' so it needs an initialised environment; the ClientEnvironment getter calls it only after
    ''' Init succeeds. The DirectCast requires BehaviorBase.Dictionaries to actually be a Stack(Of
    ''' IDictionary).
    ''' </summary>
    Public Shared Sub LoadDictionaries()
        BehaviorBase.ClearCache()
        Dim dictionaries = DirectCast(BehaviorBase.Dictionaries, Stack(Of IDictionary))
        dictionaries.Clear()
        ' Script resources go in first, so they sit at the bottom of the stack, under behavior
        ' resources and the settings pushed next.
        dictionaries.Push(_ClientEnvironment.Script.Resource)
        dictionaries.Push(_ClientEnvironment.Behavior.Resource)

        TryPushCustomSettings()

    End Sub

    ''' <summary>
    ''' Looks in three places in turn: the environment's template resources, then the application's
    ''' resources, then the supplied fallback. An application resource under that key that is not a
    ''' DataTemplate counts as not found, so the fallback is returned.
    ''' </summary>
    Public Shared Function TryGetDataTemplate(templateKey As String, Optional fallbackTemplate As DataTemplate = Nothing) As DataTemplate
        Dim template As DataTemplate = ClientEnvironment.Templates.Resource.GetResource(Of DataTemplate)(templateKey)
        If template Is Nothing Then
            Dim oTmp = Application.Current.TryFindResource(templateKey)
            If oTmp IsNot Nothing Then
                template = TryCast(oTmp, DataTemplate)
            End If
        End If


        If template IsNot Nothing Then Return template
        Return fallbackTemplate
    End Function

    ''' <summary>
    ''' Builds the environment once, from the dev-template folder, the loaded resource package and
    ''' the session's access point. The field is assigned even when Init fails: a failed environment
    ''' is logged as fatal, never retried, and its dictionaries stay unloaded.
    ''' </summary>
    Public Shared ReadOnly Property ClientEnvironment As WPFEnvironment
        Get
            If _ClientEnvironment Is Nothing Then
                Dim TemplatePath As String = System.IO.Path.Combine(AppDataFolder, "devtemplates")
                _ClientEnvironment = New WPFEnvironment(TemplatePath, LoadedResourcePackage, SessionContext.AccessPoint)
                If _ClientEnvironment.Init = False Then
                    log.Fatal(New Exception("Error while Initializing Environment"), "Umgebung konnte nicht erstellt werden")
                Else
                    LoadDictionaries()

                End If
                ' Assigned on both branches, so script expressions read defaults from the
                ' dictionary stack even when loading failed.
                Syrenia.Expressions.ExpressionBase.DefaultValueProvider = BehaviorBase.Dictionaries
                If _ClientEnvironment.Definition IsNot Nothing Then
                    ' The local-configuration marker and detail text are set only when at least
                    ' one of the four resources comes from a local copy. Example: if only
                    ' Templates is local, the detail reads Definition online, Templates lokal,
                    ' Script online, Workspace online, one per line.
                    If _ClientEnvironment.Definition.IsUsingLocalCopy OrElse _ClientEnvironment.Workspace.IsUsingLocalCopy OrElse _ClientEnvironment.Script.IsUsingLocalCopy OrElse _ClientEnvironment.Templates.IsUsingLocalCopy Then
                        MainViewModel.AppInfo.ConfigurationInfo = "Lokal!"
                        Dim configurationInfoDetail As New System.Text.StringBuilder
                        If _ClientEnvironment.Definition.IsUsingLocalCopy Then
                            configurationInfoDetail.AppendLine("Definition: lokal")

                        Else
                            configurationInfoDetail.AppendLine("Definition: online")
                        End If
                        If _ClientEnvironment.Templates.IsUsingLocalCopy Then
                            configurationInfoDetail.AppendLine("Templates: lokal")

                        Else
                            configurationInfoDetail.AppendLine("Templates: online")
                        End If
                        If _ClientEnvironment.Script.IsUsingLocalCopy Then
                            configurationInfoDetail.AppendLine("Script: lokal")

                        Else
                            configurationInfoDetail.AppendLine("Script: online")
                        End If
                        If _ClientEnvironment.Workspace.IsUsingLocalCopy Then
                            configurationInfoDetail.AppendLine("Workspace: lokal")

                        Else
                            configurationInfoDetail.AppendLine("Workspace: online")
                        End If

                        MainViewModel.AppInfo.ConfigurationInfoDetail = configurationInfoDetail.ToString

                    End If
                    MainViewModel.AppInfo.DefinitionName = _ClientEnvironment.Definition.Resource.Label
                End If
            End If
            Return _ClientEnvironment
        End Get
    End Property


    ''' <summary>
    ''' Fire-and-forget variant of CallDialogAsync. The returned task, and therefore the user's
    ''' choice, is discarded.
    ''' </summary>
    Friend Shared Sub CallDialog(dialogViewModel As ViewModelBase, Optional footerContent As Object = Nothing)
        MainViewModel.WaitForInteraction(MessageboxInteractor.CustomDialog(dialogViewModel.DisplayName.Value, dialogViewModel, dialogViewModel.DisplayIcon, footerContent))
    End Sub

    ''' <summary>
    ''' Opens the view model as a custom dialog titled with its DisplayName and icon. The task
    ''' completes with the user's InteractionChoice.
    ''' </summary>
    Friend Shared Function CallDialogAsync(dialogViewModel As ViewModelBase, Optional footerContent As Object = Nothing) As Task(Of Utilities.InteractionChoices.InteractionChoice)
        Return MainViewModel.WaitForInteraction(MessageboxInteractor.CustomDialog(dialogViewModel.DisplayName.Value, dialogViewModel, dialogViewModel.DisplayIcon, footerContent))
    End Function

    ''' <summary>
    ''' Adds project and then user settings on top of the dictionary stack. After LoadDictionaries
    ''' the stack holds 2 entries, so the check passes and pushes 2 more. Once it holds 4, repeated
    ''' calls do nothing. Because a Stack enumerates from its top, UserSettings comes first, then
    ''' ProjectSettings, Behavior and Script.
    ''' </summary>
    Friend Shared Sub TryPushCustomSettings()
        'push settings to Stack
        Try
            Dim _dicStack = BehaviorBase.Dictionaries
            If _dicStack.Count < 3 Then
                _dicStack.Push(ProjectSettings.Settings)
                log.Info("ProjectSettings pushed to BehaviorStack")
                _dicStack.Push(UserSettings.Settings)
                log.Info("UserSettings pushed to BehaviorStack")
            End If
        Catch ex As Exception
            ' Failure here is only a warning; lookups then run without the settings layers.
            log.Warn(ex, "UserSettings could not be pushed to BehaviorStack")
        End Try
    End Sub

    ''' <summary>
    ''' Lazily created and kept for the process. TryPushCustomSettings pushes its Settings
    ''' dictionary.
    ''' </summary>
    Public Shared ReadOnly Property UserSettings As UserSettings
        Get
            If _UserSettings Is Nothing Then
                _UserSettings = New UserSettings()
            End If

            Return _UserSettings
        End Get
    End Property
    Public Shared ReadOnly Property ProjectSettings As ProjectSettings
        Get
            If _ProjectSettings Is Nothing Then
                _ProjectSettings = New ProjectSettings()
            End If

            Return _ProjectSettings
        End Get
    End Property

    ''' <summary>
    ''' Developer mode is a plain process-wide flag toggled explicitly. Nothing in this class
    ''' switches it automatically.
    ''' </summary>
    Public Shared Sub DevModeOn()
        _IsInDeveloperMode = True
    End Sub
    Public Shared Sub DevModeOff()
        _IsInDeveloperMode = False
    End Sub
    Public Shared ReadOnly Property IsInDeveloperMode As Boolean
        Get
            Return _IsInDeveloperMode
        End Get
    End Property


    ''' <summary>
    ''' The False argument is MvvmLight's keepTargetAlive, so the messenger does not hold the
    ''' listener alive on its own.
    ''' </summary>
    Public Shared Sub RegisterForClientUpdates(recipient As IClientUpdateListener)
        Messenger.Register(Of ClientUpdateMessage)(recipient, AddressOf recipient.OnClientUpdates, False)
    End Sub

    Private Shared _EditSystemSettingsCommand As ICommand
    ''' <summary>
    ''' The command opens the application settings dialog. When that task finishes without faulting,
    ''' the connection settings are written back to their branch-specific file. The
    ''' InteractionChoice is not inspected, so any non-faulted outcome saves.
    ''' </summary>
    Public Shared ReadOnly Property EditSystemSettingsCommand As ICommand
        Get
            If _EditSystemSettingsCommand Is Nothing Then
                _EditSystemSettingsCommand = New GalaSoft.MvvmLight.CommandWpf.RelayCommand(
            Sub()
                Dim Task = CallDialogAsync(ViewApplicationSettings.Instance)
                Task.ContinueWith(AddressOf OnSystemSettingsEdited)
            End Sub)
            End If
            Return _EditSystemSettingsCommand
        End Get
    End Property

    Friend Shared Sub OnSystemSettingsEdited(obj As Task(Of Utilities.InteractionChoices.InteractionChoice))
        If obj.IsCompleted AndAlso Not obj.IsFaulted Then
            XMLHelper.SaveAsXMLFile(ClientConnectionSetting, ClientConnectionSettingsFilePath)
        End If
    End Sub


    Private Shared _EditDevTemplatesCommand As ICommand
    Public Shared ReadOnly Property EditDevTemplatesCommand As ICommand
        Get
            If _EditDevTemplatesCommand Is Nothing Then
                ' Opens the development editor pane using its default descriptor.
                _EditDevTemplatesCommand = New OpenPaneCommand With {.ViewModel = ViewDevelopmentEditor.Descriptor.Default}
            End If
            Return _EditDevTemplatesCommand
        End Get
    End Property

    ''' <summary>
    ''' Queues the factory's view model onto the current workspace on the UI thread, or runs it at
    ''' once if already there. The Try only covers scheduling; an exception thrown later inside the
    ''' queued lambda is not caught here.
    ''' </summary>
    Public Shared Sub CallIntoView(factory As IViewModelContainer.ViewModelFactoryDelegate)
        Try
            DispatcherHelper.CheckBeginInvokeOnUI(Sub() MainViewModel.CurrentWorkspace.SetViewBG(PaneWrapper.Make(factory)))
        Catch ex As Exception
            log.Warn(ex, "Could not call ViewModel into View")
        End Try
    End Sub
    ''' <summary>
    ''' Same as the factory overload, wrapping an existing view model in a factory that returns it.
    ''' </summary>
    Public Shared Sub CallIntoView(viewModel As ViewModelBase)
        Try
            DispatcherHelper.CheckBeginInvokeOnUI(Sub() MainViewModel.CurrentWorkspace.SetViewBG(PaneWrapper.Make(Function() viewModel)))
        Catch ex As Exception
            log.Warn(ex, "Could not call ViewModel into View")
        End Try

    End Sub

    Public Shared ReadOnly Property MainViewModel As ViewModel.MainViewModelBase
        Get
            Return GetService(Of ViewModel.MainViewModelBase)()
        End Get
    End Property

    ''' <summary>
    ''' Nothing when no workspace is registered or resolution throws. MakeNewViewServiceObjectAsync
    ''' depends on this being set.
    ''' </summary>
    Public Shared ReadOnly Property ViewWorkspace As ViewWorkspaceBase
        Get
            Try
                Return GetService(Of ViewWorkspaceBase)()
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Shape of the per-branch connectionsettings XML file: database connection options and proxy
    ''' options.
    ''' </summary>
    Public Class ClientConnectionSettings
        Public Property DatabaseConnection As CosmosDBFactoryBase.ConnectionSettings
        Public Property Proxy As ProxySettings
    End Class

    Private Shared _ClientConnectionSetting As ClientConnectionSettings
    ''' <summary>
    ''' Loaded once, on first read, with three possible outcomes. If the file exists, it is
    ''' deserialised and logged. If reading fails, defaults are used in memory and the file is left
    ''' untouched. If the file is missing, defaults are created and written to disk; should that
    ''' write fail, the defaults are still kept.
    ''' </summary>
    Public Shared ReadOnly Property ClientConnectionSetting As ClientConnectionSettings
        Get
            If _ClientConnectionSetting Is Nothing Then
                If System.IO.File.Exists(ClientConnectionSettingsFilePath) Then
                    Try
                        _ClientConnectionSetting = XMLHelper.LoadFromFile(Of ClientConnectionSettings)(ClientConnectionSettingsFilePath)
                        log.Debug("Using Proxy Settings:")
                        log.Debug(XMLHelper.SerializeToString(_ClientConnectionSetting))
                    Catch ex As Exception
                        log.Error(ex, "Could Not read ProxySettings From " & ClientConnectionSettingsFilePath)
                        _ClientConnectionSetting = New ClientConnectionSettings With {.DatabaseConnection = New CosmosDBFactoryBase.ConnectionSettings(), .Proxy = New WebClient.ProxySettings}
                    End Try
                Else
                    Try
                        _ClientConnectionSetting = New ClientConnectionSettings With {.DatabaseConnection = New CosmosDBFactoryBase.ConnectionSettings(), .Proxy = New WebClient.ProxySettings}
                        XMLHelper.SaveAsXMLFile(_ClientConnectionSetting, ClientConnectionSettingsFilePath)
                    Catch ex As Exception
                        log.Error(ex, "Could Not save ProxySettings to " & ClientConnectionSettingsFilePath)
                    End Try

                End If
            End If
            Return _ClientConnectionSetting
        End Get
    End Property


    ''' <summary>
    ''' Resolves the export service anew on each execution and passes it the grid control given as
    ''' the command parameter.
    ''' </summary>
    Private Shared _ExportToExcelCommand As ICommand = New RelayCommand(Of Xceed.Wpf.DataGrid.DataGridControl)(
        Sub(c)
            GetService(Of ExcelExportService)().DoExport(c)
        End Sub
        )

    Public Shared ReadOnly Property ExportToExcelCommand As ICommand
        Get
            Return _ExportToExcelCommand
        End Get
    End Property


    Public Shared ReadOnly Property ServiceObjects As InternalObjectCache
        Get
            Return GetService(Of InternalObjectCache)()
        End Get
    End Property


    Private Shared Function _WebClientConfigFactory() As WebClient.TodoConnectClient.Config
        Return New WebClient.TodoConnectClient.Config(New Uri(FrameworkConfig.TodoServiceURL)) With {.ProxySettings = ClientConnectionSetting.Proxy}
    End Function


    Private Shared _MasterConnector As CosmosDBMaster
    ''' <summary>
    ''' Built once. The shared connection setting on CosmosDBFactoryBase is assigned before the
    ''' connector is constructed, so both reflect the same file. A custom HTTP handler is attached
    ''' only when the proxy is used for something other than None.
    ''' </summary>
    Private Shared ReadOnly Property MasterConnector As CosmosDBMaster
        Get
            If _MasterConnector Is Nothing Then
                CosmosDBFactoryBase.ConnectionSetting = ClientConnectionSetting.DatabaseConnection
                _MasterConnector = New CosmosDBMaster(FrameworkConfig.ServiceEndpointURI, FrameworkConfig.GetMasterKey(""))
                If ClientConnectionSetting.Proxy.UseProxyFor <> ProxySettings.ProxyUses.None Then
                    _MasterConnector.HttpHandler = ClientConnectionSetting.Proxy.GetHandler(ProxySettings.ProxyUses.Connector)
                End If
            End If
            Return _MasterConnector
        End Get
    End Property

    ''' <summary>
    ''' Registers a NoCache fallback when no offline cache has been registered, so later reads
    ''' return that same instance. If anything throws, a fresh unregistered NoCache is returned
    ''' instead.
    ''' </summary>
    Public Shared ReadOnly Property LocalCache As IOfflineCache(Of String)
        Get
            Try
                If GetService(Of IOfflineCache(Of String)) Is Nothing Then
                    Register(Of IOfflineCache(Of String), DBAccess.NoCache)()
                End If
                Return GetService(Of IOfflineCache(Of String))()
            Catch ex As Exception
                log.Warn(ex, "Error while Getting LocalCache")
                Return New DBAccess.NoCache
            End Try
        End Get


    End Property

    Public Shared ReadOnly Property LoginService As TodoConnectClient
        Get
            Return GetService(Of TodoConnectClient)()
        End Get
    End Property


    ''' <summary>
    ''' Shared local folder that both ServiceAttachments instances below store their files in.
    ''' </summary>
    Public Shared ReadOnly Property AttachmentFolder As String
        Get
            Return Utilities.Helpers.GetAndCreatePath(Path.Combine(AppDataFolder, "Attachments"), True)
        End Get
    End Property

    Public Shared ReadOnly Property ToolFolder As String
        Get
            Return Utilities.Helpers.GetAndCreatePath(Path.Combine(AppDataFolder, "Tools"))
        End Get
    End Property

    Private Shared _InternalObjectAttachments As ServiceAttachments
    ''' <summary>
    ''' Attachments for service documents. It shares folder and storage connection with
    ''' ServiceObjectAttachments; only the "service" container name differs.
    ''' </summary>
    Public Shared ReadOnly Property InternalObjectAttachments As ServiceAttachments
        Get
            If _InternalObjectAttachments Is Nothing Then
                _InternalObjectAttachments = New ServiceAttachments(AttachmentFolder, StorageConnectionString, "service", Messenger)
            End If

            Return _InternalObjectAttachments
        End Get
    End Property

    Private Shared _ServiceObjectAttachments As ServiceAttachments
    Public Shared ReadOnly Property ServiceObjectAttachments As ServiceAttachments
        Get
            If _ServiceObjectAttachments Is Nothing Then
                _ServiceObjectAttachments = New ServiceAttachments(AttachmentFolder, StorageConnectionString, "customer", Messenger)
            End If

            Return _ServiceObjectAttachments
        End Get
    End Property


    ''' <summary>
    ''' Bound to the project ID current at first read. Switching projects later does not rebuild it.
    ''' </summary>
    Public Shared ReadOnly Property GeneralAttachments As ViewProjectAttachments
        Get
            If _GeneralAttachments Is Nothing Then
                _GeneralAttachments = New ViewProjectAttachments(SessionContext.Project.ObjectID)
            End If

            Return _GeneralAttachments
        End Get
    End Property


    ''' <summary>
    ''' Bound to the project current at first read. ClearAttachmentCache walks its AttachmentList.
    ''' </summary>
    Public Shared ReadOnly Property TemplateAttachments As ViewProjectTemplates
        Get
            If _TemplateAttachments Is Nothing Then
                _TemplateAttachments = New ViewProjectTemplates(SessionContext.Project.ObjectID)
            End If

            Return _TemplateAttachments
        End Get
    End Property


    ''' <summary>
    ''' Service-database document attachments, backed by the InternalObjectAttachments store.
    ''' </summary>
    Public Shared ReadOnly Property GeneralServiceAttachments As ViewDocumentAttachments
        Get
            If _GeneralServiceAttachments Is Nothing Then
                _GeneralServiceAttachments = New ViewDocumentAttachments("service", ServiceDB, InternalObjectAttachments, Nothing)
            End If


            Return _GeneralServiceAttachments
        End Get
    End Property

    ''' <summary>
    ''' Machine-local app-data folder. It returns an empty string instead of throwing, so callers
    ''' that combine it end up with a relative path.
    ''' </summary>
    Public Shared ReadOnly Property LocalAppDataFolder As String
        Get
            Try
                Return Utilities.Helpers.GetAndCreatePath(Path.Combine(GetFolderPath(SpecialFolder.LocalApplicationData), "todo.service"))

            Catch ex As Exception
                log.Error(ex, "Error while getting LocalAppDataFolder")

            End Try
            Return ""
        End Get
    End Property


    ''' <summary>
    ''' Roaming app-data folder holding settings files, dev templates, attachments and per-user
    ''' data. It also returns an empty string on failure.
    ''' </summary>
    Public Shared ReadOnly Property AppDataFolder As String
        Get
            Try
                Return Utilities.Helpers.GetAndCreatePath(Path.Combine(GetFolderPath(SpecialFolder.ApplicationData), "todo.service", "desktop"))
            Catch ex As Exception
                log.Error(ex, "Error while getting AppDataFolder")
            End Try
            Return ""
        End Get
    End Property


    ''' <summary>
    ''' Removes the cache file under its older name before returning the current cache database path
    ''' in the same Cache folder. Because this runs on every read, a stale file reappearing is
    ''' deleted again.
    ''' </summary>
    Public Shared ReadOnly Property LocalCachePath() As String
        Get
            Try
                Dim deleteOldPath = Path.Combine(Utilities.Helpers.GetAndCreatePath(Path.Combine(LocalAppDataFolder, "Cache")), "AzureDocuments.db")
                If File.Exists(deleteOldPath) Then
                    log.Info("old cache file is being deleted")
                    File.Delete(deleteOldPath)
                End If
                Return Path.Combine(Utilities.Helpers.GetAndCreatePath(Path.Combine(LocalAppDataFolder, "Cache")), "azd.db")
            Catch ex As Exception
                log.Error(ex, "Error getting LocalCachePath")
            End Try
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Per-user subfolder named after the logged-in user's ObjectID. It is empty if there is no
    ''' user yet.
    ''' </summary>
    Public Shared ReadOnly Property UserDataFolder As String
        Get
            Try
                Return Utilities.Helpers.GetAndCreatePath(Path.Combine(AppDataFolder, SessionContext.User.ObjectID.ToString()))
            Catch ex As Exception
                log.Error(ex, "Error while getting UserDataFolder")
            End Try
            Return ""
        End Get
    End Property

    Public Shared ReadOnly Property UserFile(strFilename As String) As String
        Get
            Return Path.Combine(UserDataFolder, strFilename)
        End Get
    End Property

    Public Shared ReadOnly Property LocalClientSettingsFilePath As String
        Get
            Try
                ' Stable (production) uses the plain file name; every other branch gets its own file, as in
                ' clientsettings-<branch>.xml, so branches never share settings.
                If Branch = Common.Enumerations.Branches.Stable Then
                    Return Path.Combine(AppDataFolder, WindowsClientSettings.ClientSettingsFileName)
                Else
                    Return Path.Combine(AppDataFolder, $"clientsettings-{Branch.ToString()}.xml")
                End If

            Catch ex As Exception
                log.Error(ex, "Error while getting ClientSettingsFilePath")
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Follows the client settings naming, with a Devsettings- prefix for non-stable branches. On
    ''' error it returns an empty string, and DevSettings then finds no file.
    ''' </summary>
    Public Shared ReadOnly Property LocalDevSettingsFilePath As String
        Get
            Try
                If Branch = Common.Enumerations.Branches.Stable Then
                    Return Path.Combine(AppDataFolder, WindowsDevSettings.DevSettingsFileName)
                Else
                    Return Path.Combine(AppDataFolder, $"Devsettings-{Branch.ToString()}.xml")
                End If
            Catch ex As Exception
                log.Error(ex, "Error while getting DevSettingsFilePath")
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Stable reads connectionsettings.xml; another branch, say Beta, would read
    ''' connectionsettings-Beta.xml.
    ''' </summary>
    Public Shared ReadOnly Property ClientConnectionSettingsFilePath As String
        Get
            Try
                If Branch = Common.Enumerations.Branches.Stable Then
                    Return Path.Combine(AppDataFolder, "connectionsettings.xml")
                Else
                    Return Path.Combine(AppDataFolder, $"connectionsettings-{Branch.ToString()}.xml")
                End If
            Catch ex As Exception
                log.Error(ex, "Error while getting ProxySettingsFilePath")
                Return ""
            End Try
        End Get
    End Property


    Private Shared _CurrentChangelog As Changelog
    ''' <summary>
    ''' Taken from the changelog.xml entry among the XML resources. First throws if that entry is
    ''' absent; the field then stays Nothing and the next read tries again.
    ''' </summary>
    Public Shared ReadOnly Property CurrentChangelog As Changelog
        Get
            If _CurrentChangelog Is Nothing Then
                Dim resourceList = CosmosDBResources.Resources.GetXML
                _CurrentChangelog = XMLHelper.DeserializeFromString(Of Changelog)(resourceList.First(Function(r) r.FileName = "changelog.xml").Body)
            End If
            Return _CurrentChangelog
        End Get
    End Property


    Private Shared _ClientSettings As WindowsClientSettings

    ''' <summary>
    ''' Loaded once from the branch-specific file. A missing file, a HashException from the sealed
    ''' file, or any other error all yield a fresh instance bound to the same path, so a later Save
    ''' writes there. Only the hash case is logged as a warning instead of an error.
    ''' </summary>
    Public Shared ReadOnly Property ClientSettings As WindowsClientSettings
        Get
            If _ClientSettings Is Nothing Then
                Try
                    If FileIO.FileSystem.FileExists(LocalClientSettingsFilePath) Then
                        _ClientSettings = ConfigFileBase.LoadFile(Of WindowsClientSettings)(LocalClientSettingsFilePath)

                    Else
                        log.Info("No Userdata present at {0}", Function() {LocalClientSettingsFilePath})
                        _ClientSettings = New WindowsClientSettings(LocalClientSettingsFilePath)

                    End If
                Catch ex As Sealable.HashException
                    log.Warn(ex, "Error while loading UserData")
                    _ClientSettings = New WindowsClientSettings(LocalClientSettingsFilePath)
                Catch ex As Exception
                    _ClientSettings = New WindowsClientSettings(LocalClientSettingsFilePath)
                    log.Error(ex, "Error while loading UserData")
                End Try
            End If
            Return _ClientSettings
        End Get
    End Property

    Private Shared _DevSettings As WindowsDevSettings

    ''' <summary>
    ''' Same loading and fallback rules as ClientSettings, applied to the developer settings file.
    ''' </summary>
    Public Shared ReadOnly Property DevSettings As WindowsDevSettings
        Get
            If _DevSettings Is Nothing Then
                Try
                    If FileIO.FileSystem.FileExists(LocalDevSettingsFilePath) Then
                        _DevSettings = ConfigFileBase.LoadFile(Of WindowsDevSettings)(LocalDevSettingsFilePath)

                    Else
                        log.Info("No Userdata present at {0}", Function() {LocalDevSettingsFilePath})
                        _DevSettings = New WindowsDevSettings(LocalDevSettingsFilePath)

                    End If
                Catch ex As Sealable.HashException
                    log.Warn(ex, "Error while loading UserData")
                    _DevSettings = New WindowsDevSettings(LocalDevSettingsFilePath)
                Catch ex As Exception
                    _DevSettings = New WindowsDevSettings(LocalDevSettingsFilePath)
                    log.Error(ex, "Error while loading UserData")
                End Try
            End If
            Return _DevSettings
        End Get
    End Property

    ''' <summary>
    ''' Public entry points onto the base locator's registration methods: by interface and
    ''' implementation, by concrete type, or by factory.
    ''' </summary>
    Public Shared Sub Register(Of TInterface As Class, TClass As {Class, TInterface})()
        _Register(Of TInterface, TClass)()
    End Sub

    Public Shared Sub Register(Of TClass As Class)()
        _Register(Of TClass)()
    End Sub

    Public Shared Sub Register(Of TClass As Class)(f As Func(Of TClass))
        _Register(Of TClass)(f)
    End Sub


    ''' <summary>
    ''' Maps model types to their view model types. Each mapping carries a cache purge policy and a
    ''' key selector that identifies instances. Models without a mapping fall back to ViewFallback.
    ''' </summary>
    Public Class DefaultViewModels
        '2019-08-13: Basic Types registrieren
        Inherits ViewModelFactory.DefaultViewModelRegister

        Public Sub New()
            MyBase.New()
            FallbackViewModelType = GetType(ViewFallback)
            Register(Of ProjectHeader)(GetType(ViewInternalProjectDefinition), FactoryCacheBase.PurgePolicies.LastUse Or FactoryCacheBase.PurgePolicies.ReleasedDisposed, Function(p) p.ObjectID)
            Register(Of CustomSettings)(GetType(ViewUserSettings), FactoryCacheBase.PurgePolicies.LastUse Or FactoryCacheBase.PurgePolicies.ReleasedDisposed, Function(p) p.ObjectID)
            Register(Of ProjectDefinition)(GetType(ViewDefinitionElement), FactoryCacheBase.PurgePolicies.ReleasedDisposed Or FactoryCacheBase.PurgePolicies.InvokedDeactivate, Function(p) p.ObjectID)
            Register(Of FrameworkUser)(GetType(ViewFrameworkUser), FactoryCacheBase.PurgePolicies.ReleasedDisposed Or FactoryCacheBase.PurgePolicies.InvokedDeactivate, Function(p) p.ObjectID)
            Register(Of ProjectAccessPoint)(GetType(ViewAccessPoint), FactoryCacheBase.PurgePolicies.ReleasedDisposed Or FactoryCacheBase.PurgePolicies.InvokedDeactivate, Function(p) p.ObjectID)
            Register(Of ProjectResources)(GetType(ViewResourcePackage), FactoryCacheBase.PurgePolicies.ReleasedDisposed Or FactoryCacheBase.PurgePolicies.InvokedDeactivate, Function(p) p.ObjectID)
            ' The constant key makes every BackupInfoFile share a single cache key.
            Register(Of BackupInfoFile)(GetType(DatabaseBackupView), FactoryCacheBase.PurgePolicies.LastUse Or FactoryCacheBase.PurgePolicies.ReleasedDisposed, Function(p) "")
            ' Service objects are keyed by their document ID, not by ObjectID like the other
            ' types.
            Register(Of ServiceModel.ServiceObject)(GetType(ViewServiceObject), FactoryCacheBase.PurgePolicies.ReleasedDisposed Or FactoryCacheBase.PurgePolicies.InvokedDeactivate, Function(p) p.CurrentID.DocumentID)
        End Sub

    End Class

    ''' <summary>
    ''' Service database settings, using the shared MasterConnector and the configured service
    ''' database.
    ''' </summary>
    Public Class SystemDBConfiguration
        Inherits DBAccess.ServiceDB.Config

        Public Sub New()
            LegacyMode = False
            Connector = WPFServiceLocator.MasterConnector
            DatabaseName = FrameworkConfig.ServiceDatabaseName
        End Sub

    End Class

    ''' <summary>
    ''' Customer database settings. The parameterless form targets the current project's data
    ''' collection and needs an active session. The other two forms take the connector from the
    ''' registered CosmosDBMaster and use no model provider.
    ''' </summary>
    Public Class CustomerDBConfiguration
        Inherits DBAccess.CustomerDB.Config

        Public Sub New()
            LegacyMode = False
            Connector = WPFServiceLocator.MasterConnector
            ModelProvider = TodoServiceLocator.ModelProvider
            DatabaseName = FrameworkConfig.ServiceDatabaseName
            Try
                CollectionName = SessionContext.Project.DataCollectionName
            Catch ex As Exception
                ' A missing project context becomes a FrameworkException with the original error
                ' attached.
                Throw New FrameworkException("Application Context was not ready", ex)
            End Try
        End Sub

        ''' <summary>
        ''' Database and collection both come from the path. LegacyMode is not set in this form.
        ''' </summary>
        Public Sub New(dbpath As DatabasePath)
            Connector = GetService(Of CosmosDBMaster)()
            ModelProvider = Nothing
            DatabaseName = dbpath.DatabaseName
            CollectionName = dbpath.CollectionName
        End Sub

        Public Sub New(collectionName As String)
            Connector = GetService(Of CosmosDBMaster)()
            ModelProvider = Nothing
            DatabaseName = FrameworkConfig.ServiceDatabaseName
            Me.CollectionName = collectionName
        End Sub

    End Class

    Shared Sub New()
        For Each p In Utilities.Helpers.FindDerivedTypes(GetType(GenericDBDocumentBase))
            log.Info("Reflecting Type {0} ", Function() {p.FullName})
            Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(p.TypeHandle)
        Next
        _Register(Of ErrorHandlingService.IExceptionHandler)(Function() FrameworkApplication.Current)
        _Register(Of GalaSoft.MvvmLight.Messaging.IMessenger)(Function() GalaSoft.MvvmLight.Messaging.Messenger.Default)
        _Register(Of GlobalDragCatcher)()
        SetAssemblies(Assembly.GetEntryAssembly, Assembly.GetAssembly(GetType(FrameworkApplication)))

        XMLHelper.Register(Of ViewModelDescriptorBase)(GetType(BehaviorBase))

        ' The pepper GUIDs are read from app settings only when the config is first resolved. A
        ' missing or malformed entry therefore throws at that point, not at startup.
        _Register(Of EscalatingPasswordChecker.Config)(Function()
                                                           Return New EscalatingPasswordChecker.Config With {.Peppers = {New Guid(ConfigurationManager.AppSettings("PrimaryPepper")),
                                                                                                    New Guid(ConfigurationManager.AppSettings("SecondaryPepper")),
                                                                                                    New Guid(ConfigurationManager.AppSettings("TertiaryPepper"))}}
                                                       End Function)


        Register(Of WebClient.TodoConnectClient.Config)(AddressOf _WebClientConfigFactory)
        _Register(Of TodoConnectClient)()

        _Register(Of TokenRenewer)()

        ' ViewModelFactory picks up its mappings through this registration of DefaultViewModels.
        _Register(Of ViewModelFactory.DefaultViewModelRegister)(Function() New DefaultViewModels)
        _Register(Of ViewModelFactory)()
        _Register(Of ViewCustomerWorkspace)()
        _Register(Of EmailTemplateCache)()
        _Register(Of EmailTemplateLibrary)()


        _Register(Of ObjectLookupService)()
        _Register(Of ArbitraryCustomerObjectManagerService)()
        _Register(Of ExcelExportService)()
        _Register(Of ObjectLoadService)()

        ' ServiceObjects: the program's own documents in the service database. (ErrorHandlingService
        ' and CustomerDB are registered by TodoServiceLocator.)
        _Register(Of InternalObjectCache)(Function() New InternalObjectCache(ServiceDB))
        ' The connector of CustomerDBConfiguration(dbpath / collection name) in customer mode; the
        ' developer workspace registers its own in its place.
        _Register(Of CosmosDBMaster)(Function() MasterConnector)

    End Sub

    ''' <summary>
    ''' Each assignment creates a new Toaster for the element and subscribes it to the messenger.
    ''' </summary>
    Public Shared Property ToastOwner As FrameworkElement
        Get
            Return _Toaster.ToastOwner
        End Get
        Set(value As FrameworkElement)
            _Toaster = New Toaster(value)
            _Toaster.Register(WPFServiceLocator.Messenger)
        End Set
    End Property


    Private Shared _SplashScreen As SplashScreen
    ''' <summary>
    ''' Assigning shows the splash screen at once. With autoClose and topMost both False, it stays
    ''' up until closed elsewhere.
    ''' </summary>
    Friend Shared Property SplashScreen As SplashScreen
        Get
            Return _SplashScreen
        End Get
        Set(value As SplashScreen)
            _SplashScreen = value
            _SplashScreen.Show(False, False)
        End Set
    End Property

    ''' <summary>
    ''' DispatcherHelper.Initialize captures the UI dispatcher, so this must run on the UI thread
    ''' before CallIntoView. The branch is stored before any settings path is read, because every
    ''' path property depends on it.
    ''' </summary>
    Public Shared Sub Init(branch As Common.Enumerations.Branches)
        log.Debug("Initialisiere ServiceLocator")
        DispatcherHelper.Initialize()
        _Branch = branch
        SplashScreen = New SplashScreen(GetType(WPFServiceLocator).Assembly, "splashscreen.png")


        log.Debug($"ViewValueFactory initialisiert mit {ViewServiceProperty.ViewValueFactory.Count} Typen")
        log.Debug($"ViewChildFactory initialisiert mit {ViewServiceModelBase.ViewChildFactory.Count} Typen")

    End Sub

    Public Shared ReadOnly Property SaveToPngCommand As ICommand = New RelayCommand(Of FrameworkElement)(AddressOf SaveToPngExecute)

    ''' <summary>
    ''' Does nothing when no target file is chosen. Otherwise it renders the element at its Width
    ''' and Height into the chosen PNG file.
    ''' </summary>
    Private Shared Sub SaveToPngExecute(obj As FrameworkElement)
        Try
            Dim FileSaved = FileEncryption.ChooseFileToSave("png Datei|*.png", "Im Portable Network Graphics Format abspeichern")
            If FileSaved IsNot Nothing Then
                WPFHelper.ExportVisual(obj, FileSaved, obj.Width, obj.Height)
            End If
        Catch ex As Exception
            log.Error(ex, "Error while Saving PNG")

        End Try
    End Sub

    ''' <summary>
    ''' An empty ID, or Nothing since VB's = treats it like an empty string, returns Nothing without
    ''' a lookup. A failed cast of the model definition or a failed lookup is logged and also gives
    ''' Nothing.
    ''' </summary>
    Public Shared Function TryGetObjectDefinition(definitionID As String) As DefinitionObject
        If definitionID = "" Then
            Return Nothing
        Else
            Try

                Return DirectCast(ModelProvider.Definition, DefinitionWithItems).GetDefinitionByID(definitionID)
            Catch ex As Exception
                log.Warn("Unable to find ObjectDefinition with id {0}", Function() {definitionID})
                Return Nothing
            End Try
        End If
    End Function


    ''' <summary>
    ''' Client settings are saved first. If that throws, the developer settings are not saved in
    ''' that call.
    ''' </summary>
    Public Shared Sub SaveClientSettings()
        Try
            ClientSettings.Save()
            DevSettings.Save()
        Catch ex As Exception
            log.Error(ex, "Error while trying to save ClientSettings")
        End Try
    End Sub


    ''' <summary>
    ''' Goes straight to MvvmLight's default messenger, which the shared constructor also registers
    ''' as this locator's IMessenger.
    ''' </summary>
    Public Shared Sub SendInteractionMessage(message As WPFControls.Extensions.Interaction.InteractionMessage)
        GalaSoft.MvvmLight.Messaging.Messenger.Default.Send(message)
    End Sub
    Public Shared Sub StopInteraction()
        SendInteractionMessage(New WPFControls.Extensions.Interaction.GlobalInteractionMessage() With {.StopInteraction = True})
    End Sub

    Public Shared Sub CloseAllPopups()
        Messenger.Send(WPFControls.ClosePopupMessage.Instance)
    End Sub


    ''' <summary>
    ''' The message text is only built if the debug log actually formats the entry.
    ''' </summary>
    Public Shared Sub BreakHere(message As Object)
        log.Debug("Breakpoint reached:{0}", Function() {message.ToString})
    End Sub
    Public Shared Function GetLibraryResource(key As String) As ViewModelDescriptorBase
        Return BehaviorBase.GetResource(Of ViewModelDescriptorBase)(key, False)
    End Function

    Private Shared _DefaultValueProvider As IDefaultValueProviderAsync
    Public Shared ReadOnly Property DefaultValueProvider As IDefaultValueProviderAsync
        Get
            ' Created on first read. MakeNewViewServiceObjectAsync uses it to scaffold default
            ' data.
            If _DefaultValueProvider Is Nothing Then
                _DefaultValueProvider = New BasicDefaultValueProvider
            End If
            Return _DefaultValueProvider
        End Get
    End Property

    Public Shared ReadOnly Property GlobalDragCatcher As GlobalDragCatcher
        Get
            Return GetService(Of GlobalDragCatcher)()
        End Get
    End Property


    ''' <summary>
    ''' Lists document ID, email and name of FrameworkUser documents that have an email and match
    ''' the given status, ordered by email.
    ''' </summary>
    Const EmailQuery As String = "SELECT c._INF.DocumentID, c._DAT.UserEmail,c._DAT.UserName FROM c WHERE c._DAT.UserEmail!=null AND  ENDSWITH(c._INF.DefinitionID,""FrameworkUser"") AND c._INF.DocumentStatus = 1 ORDER BY c._DAT.UserEmail"

    Private Shared _AvailableEMails As ObservableCollection(Of UserShell)
    Public Shared ReadOnly Property AvailableEMails As ObservableCollection(Of UserShell)
        Get
            Return _AvailableEMails
        End Get
    End Property

    ''' <summary>
    ''' Queries only while the list is still Nothing. The returned task is the continuation, so
    ''' awaiting it waits until AvailableEMails is filled. Calls made before that point each run
    ''' their own query.
    ''' </summary>
    Public Shared Function GetTodoUsersAsync() As Task
        If _AvailableEMails Is Nothing Then
            Return ServiceDB.QueryJsonString(EmailQuery).ContinueWith(AddressOf FillEmails)
        Else
            Return Task.CompletedTask
        End If
    End Function

    ''' <summary>
    ''' Turns each JSON row into a UserShell built from DocumentID, UserName and UserEmail in that
    ''' order. Note this differs from the query's column order.
    ''' </summary>
    Private Shared Sub FillEmails(obj As Task(Of String))
        If obj.IsCompleted Then
            Dim item As Newtonsoft.Json.Linq.JArray
            item = Newtonsoft.Json.Linq.JArray.Parse(obj.Result)
            _AvailableEMails = New ObservableCollection(Of UserShell)(item.Select(Function(x) New UserShell(x.Value(Of String)("DocumentID"), x.Value(Of String)("UserName"), x.Value(Of String)("UserEmail"))))
        End If

    End Sub

    ''' <summary>
    ''' Without predefined data, defaults are scaffolded from the definition, which must then be a
    ''' DefinitionWithItems. The new service object gets a fresh identity derived from the
    ''' definition ID. It is wrapped for the current workspace, which must be registered.
    ''' </summary>
    Public Shared Async Function MakeNewViewServiceObjectAsync(def As DefinitionObject, Optional preDefinedData As JObject = Nothing) As Task(Of ViewServiceObject)
        If preDefinedData Is Nothing Then preDefinedData = Await DirectCast(def, DefinitionWithItems).DataScaffoldAsync(DefaultValueProvider)
        Dim LocalSO As New ServiceModel.ServiceObject(def, ModelProvider)
        LocalSO.SetDoc(New Utilities.DBItemMessages.DocumentInfo(DatabaseObjectIdentity.MakeNew(def.ID), preDefinedData))

        Return New ViewModel.ViewServiceObject(LocalSO, ViewWorkspace.WorkspaceContext, Nothing)

    End Function

    ''' <summary>
    ''' Picks the first non-empty source in this order: DataContextGenerator script, ScriptViewModel
    ''' run through ObservableObjectFactoryAsync, AsyncGenerator function name, otherwise the
    ''' injected object itself. A template with both ScriptViewModel and AsyncGenerator set
    ''' therefore uses ScriptViewModel. Script errors are logged and yield Nothing.
    ''' </summary>
    Public Shared Async Function GetModelFromCustomTemplate(template As ICustomTemplate, Optional injectedObject As Object = Nothing) As Task(Of Object)
        Try
            Dim RetVal As Object
            If template.DataContextGenerator <> "" Then
                RetVal = Await ClientEnvironment.Script.Resource.Engine.RunAsync(injectedObject, template.DataContextGenerator)
            Else
                If template.ScriptViewModel <> "" Then
                    RetVal = Await ClientEnvironment.Script.Resource.Engine.CallAsync("ObservableObjectFactoryAsync", JSUserEngine.Scripting.UserEngine.Sanitize(template.ScriptViewModel), injectedObject)
                Else
                    If template.AsyncGenerator <> "" Then
                        RetVal = Await ClientEnvironment.Script.Resource.Engine.CallAsync(template.AsyncGenerator, injectedObject)
                    Else
                        RetVal = injectedObject

                    End If

                End If

            End If
            Return RetVal
        Catch ex As Exception
            log.Error(ex, "Error getting Custom Model")
            Return Nothing
        End Try

    End Function

End Class
