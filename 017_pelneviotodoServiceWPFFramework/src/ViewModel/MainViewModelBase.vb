' A base view model that drives the main window through startup. It checks the service connection
' with retries, shows the login view, and after a successful login loads the resource package and
' settings before switching to the workspace. _MainAsync runs the connection and login flow.
' HandleLogin, called with the login results, finishes session setup and then uses _HandleLogin on
' the UI thread to pick what to show. SetAppContent is the single place that changes the shown
' content, and it keeps CurrentWorkspace in step with AppContent.
Imports GalaSoft.MvvmLight
Imports GalaSoft.MvvmLight.Command
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.Utilities.InteractionChoices
Imports pelnevio.Common.WPFControls
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Common.Enumerations
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.todoService.DBAccess
Imports pelnevio.todoService.ServiceModel
Imports pelnevio.todoService.WebClient
Imports pelnevio.todoService.WebClient.Communication
Imports pelnevio.todoService.WebClient.TodoConnectClient
Imports NLog

Namespace ViewModel
	''' <summary>
	''' Derived classes supply the service registration, the workspace loader and the attachment
	''' sources. RegisterServices is called from the base constructor, so an override runs before
	''' the derived constructor body.
	''' </summary>
	Public MustInherit Class MainViewModelBase
		Inherits ConfirmableViewModelBase
		Private Shared ReadOnly log As New LogService(LogManager.GetCurrentClassLogger())
		''' <summary>
		''' Upper deployment stage used for resource packages when the branch is neither Stable nor
		''' Beta.
		''' </summary>
		Private ReadOnly MAXDEVDEPLOYMENTSTAGE As pelnevio.todoService.Enumerations.DeploymentStages = Enumerations.DeploymentStages.Development
		Sub New()
			' Nothing is passed to the base constructor, and confirmations come through the
			' _GetConfirmation override below.
			MyBase.New(Nothing)
			log.Debug($"Created new {Me}", Nothing)

			' Each attachment upload or download message produces a toast notification through
			' _NotifyAboutAttachmentChanges.
			WPFServiceLocator.Messenger.Register(Of pelnevio.todoService.ServiceAttachments.AttachmentIOMessage)(Me, AddressOf _NotifyAboutAttachmentChanges, False)

			RegisterServices()
		End Sub
		''' <summary>
		''' Builds "Anhang ID &lt;id&gt;" and appends the uploaded or downloaded wording. Any other
		''' direction sends only the ID prefix.
		''' </summary>
		Private Sub _NotifyAboutAttachmentChanges(obj As ServiceAttachments.AttachmentIOMessage)

			Dim message As String = $"Anhang ID {obj.FileID} "
			If obj.Direction = ServiceAttachments.AttachmentIOMessage.Directions.Uploaded Then
				message &= "wurde hochgeladen."
			ElseIf obj.Direction = ServiceAttachments.AttachmentIOMessage.Directions.Downloaded Then
				message &= "wurde heruntergeladen."
			End If

			WPFServiceLocator.NotifyUser(message, "_ToastNotification")

		End Sub


		''' <summary>
		''' Created lazily by the derived factory and cached. If the factory returns Nothing, it is
		''' called again on the next read.
		''' </summary>
		Public ReadOnly Property WordTemplates As ViewDocumentAttachments
			Get
				If _WordTemplates Is Nothing Then
					_WordTemplates = _GetWordTemplates()
				End If
				Return _WordTemplates
			End Get
		End Property
		Private _WordTemplates As ViewDocumentAttachments
		Protected MustOverride Function _GetWordTemplates() As ViewDocumentAttachments
		''' <summary>
		''' Same lazy caching as WordTemplates, backed by _GetGlobalAttachments.
		''' </summary>
		Public ReadOnly Property GlobalAttachments As ViewDocumentAttachments
			Get
				If _GlobalAttachments Is Nothing Then
					_GlobalAttachments = _GetGlobalAttachments()
				End If
				Return _GlobalAttachments
			End Get
		End Property
		Private _GlobalAttachments As ViewDocumentAttachments
		Protected MustOverride Function _GetGlobalAttachments() As ViewDocumentAttachments

		''' <summary>
		''' Each command below opens one dialog or pane through WPFServiceLocator. None of them
		''' checks whether it can execute.
		''' </summary>
		Public ReadOnly Property ChangePasswordCommand As System.Windows.Input.ICommand = New GalaSoft.MvvmLight.CommandWpf.RelayCommand(Sub()
																																  WPFServiceLocator.CallDialog(New ViewUserData, Nothing)
																															  End Sub, False)
		Public ReadOnly Property ChangeSettingsCommand As System.Windows.Input.ICommand = New GalaSoft.MvvmLight.CommandWpf.RelayCommand(Sub()
																																  WPFServiceLocator.CallDialog(New ViewApplicationData, Nothing)
																															  End Sub, False)
		Public ReadOnly Property ShowDevToolsCommand As System.Windows.Input.ICommand = New GalaSoft.MvvmLight.CommandWpf.RelayCommand(Sub()
																																WPFServiceLocator.CallDialog(New ViewDevTools, Nothing)
																															End Sub, False)
		Public ReadOnly Property EditTemplatesCommand As System.Windows.Input.ICommand = New GalaSoft.MvvmLight.CommandWpf.RelayCommand(Sub()
																																 WPFServiceLocator.CallIntoView(ViewProjectTemplates.Singleton)
																															 End Sub, False)
		Public ReadOnly Property OpenGeneralAttachmentsCommand As System.Windows.Input.ICommand = New GalaSoft.MvvmLight.CommandWpf.RelayCommand(Sub()
																																		  WPFServiceLocator.GeneralAttachments.OpenInPaneCommand.Execute(Nothing)
																																	  End Sub, False)

		''' <summary>
		''' Has no change notification, so bindings do not see updates to this property.
		''' </summary>
		Public Property UserProxyStatus As UserProxyStates

		''' <summary>
		''' Result of one TryConnect attempt, stored in Connected and read by the retry loop in
		''' _MainAsync.
		''' </summary>
		Public Enum ConnectionStatus
			Connected
			RetryConnection
			DoNotRetryConnection
			IncompatibleVersion
			Maintenance
			NotConnected
			AuthenticationRequired
		End Enum

		Public Enum UserProxyStates
			NotShowing
			AwaitingInput
			InputCanceled
			InputConfirmed
		End Enum
		''' <summary>
		''' AppInfo, Configuration and LoginHandler are each created on first read and reused
		''' afterwards.
		''' </summary>
		Public ReadOnly Property AppInfo As TodoAppInfos
			Get
				If _AppInfo Is Nothing Then _AppInfo = New TodoAppInfos
				Return _AppInfo
			End Get
		End Property
		Private _AppInfo As TodoAppInfos
		Public ReadOnly Property Configuration As FrameworkConfig
			Get
				If _Configuration Is Nothing Then _Configuration = New FrameworkConfig
				Return _Configuration
			End Get
		End Property
		Private _Configuration As FrameworkConfig
		Public ReadOnly Property LoginHandler As ViewLoginHandler
			Get
				If _LoginHandler Is Nothing Then _LoginHandler = New ViewLoginHandler
				Return _LoginHandler
			End Get
		End Property

		Private _LoginHandler As ViewLoginHandler
		''' <summary>
		''' Authorization result kept by HandleLogin so it can be passed to _HandleLogin once the UI
		''' thread runs it.
		''' </summary>
		Private _LoginResult As pelnevio.Common.Utilities.PasswordMatchResults
		''' <summary>
		''' Decides the next view from the password check. Wrong sets a message on the login
		''' handler. Correct opens the workspace. Outdated opens the workspace only when the user
		''' declines to change the password now. For Expired, the method shows a message box and
		''' does nothing more.
		''' </summary>
		Protected Friend Overridable Sub _HandleLogin(loggedInUser As FrameworkUser, passwordMatch As pelnevio.Common.Utilities.PasswordMatchResults)

			If passwordMatch = PasswordMatchResults.Wrong Then
				LoginHandler.LoginProblemMessage = "Das eingegebene Kennwort war nicht korrekt"
			ElseIf passwordMatch = PasswordMatchResults.Outdated Then
				If MsgBox("Ihr Kennwort ist veraltet. Sie sollten es bei Gelegenheit ändern, bevor es abläuft. Möchten Sie es jetzt ändern?", MsgBoxStyle.Exclamation Or MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then
					GoToWorkSpace()
				End If
			ElseIf passwordMatch = PasswordMatchResults.Expired Then
				MsgBox("Ihr Kennwort ist abgelaufen. Sie müssen es jetzt ändern, sonst kann die Anmeldung nicht durchgeführt werden. Nach der nächsten Schlüsselrotation kann Ihr Kennwort nur noch von einem Administrator zurückgesetzt werden.", MsgBoxStyle.Critical Or MsgBoxStyle.OkCancel)
			ElseIf passwordMatch = PasswordMatchResults.Correct Then
				GoToWorkSpace()
			End If

		End Sub
		''' <summary>
		''' Switches the main content to the shared workspace view model. SetAppContent then also
		''' records it as CurrentWorkspace.
		''' </summary>
		Friend Sub GoToWorkSpace()
			SetAppContent(WPFServiceLocator.ViewWorkspace)
		End Sub
		Private Sub ShowLogin()
			log.Info("Showing Login", Nothing)
			SetAppContent(LoginHandler)
		End Sub
		Public ReadOnly Property Connected As ConnectionStatus = ConnectionStatus.NotConnected

		Public ReadOnly Property AppContent As pelnevio.todoService.Common.ViewModel.ViewModelBase
		Public ReadOnly Property CurrentWorkspace As ViewWorkspaceBase
		''' <summary>
		''' Replaces the shown content only when it changes. Passing the same instance does nothing
		''' and raises no notifications. When the new content is a ViewWorkspaceBase, it also
		''' becomes CurrentWorkspace; other non-null content clears it.
		''' </summary>
		Protected Friend Sub SetAppContent(value As pelnevio.todoService.Common.ViewModel.ViewModelBase)

			If value Is Nothing OrElse _AppContent Is Nothing OrElse value IsNot _AppContent Then
				_AppContent = value
				If _AppContent IsNot Nothing Then
					If TypeOf _AppContent Is ViewWorkspaceBase Then
						_CurrentWorkspace = _AppContent
					Else
						_CurrentWorkspace = Nothing
					End If
				End If
				' Both notifications are raised for every accepted change, so bindings to either
				' property refresh together.
				RaisePropertyChanged(NameOf(CurrentWorkspace))

				RaisePropertyChanged(NameOf(AppContent))
			End If

		End Sub
		Private Sub AssertContent()

		End Sub
		Public Property LastUserMessage As String
			Get
				Return _LastUserMessage
			End Get
			Set(value As String)
				' The MvvmLight Set helper updates the field and raises PropertyChanged only when
				' the value differs. False turns off messenger broadcasting.
				[Set](NameOf(LastUserMessage), _LastUserMessage, value, False)
			End Set
		End Property
		Private _LastUserMessage As String
		Public MustOverride Sub RegisterServices()
		Public MustOverride Function LoadWorkspace() As WorkspaceBase

		''' <summary>
		''' Async Sub entry point, so callers cannot await it. Any exception from _MainAsync is
		''' raised on the calling synchronization context.
		''' </summary>
		Public Async Sub MainAsync()
			Await _MainAsync()

		End Sub
		''' <summary>
		''' Shows an indeterminate progress dialog, then tries to connect up to three times. On
		''' failure it offers the connection settings and restarts itself. On success it logs the
		''' clock comparison, loads the users and shows the login view.
		''' </summary>
		Protected Overridable Async Function _MainAsync() As Task

			AsyncInteraction(ProgressInteractor.Indeterminate("Verbindung wird hergestellt...", "server-network", "Bitte warten Sie einen Augenblick, während die Verbindung zu todo.service hergestellt wird.", False), Nothing)

			Dim i As Integer = 0
			Do
				' The timeout grows with each counted attempt: 5 + (0+1)*15 = 20 on the first try,
				' 35 on the second and 50 on the third.
				_Connected = Await TryConnect(5 + (i + 1) * 15)
				Select Case Connected
					' IncompatibleVersion and Maintenance do not advance the counter. When
					' maintenance is ignored through DebugSettings, the status is forced to
					' Connected, which ends the loop.
					Case ConnectionStatus.IncompatibleVersion
						Await WaitForInteraction(MessageboxInteractor.OkOnly("Verbindung fehlgeschlagen", "server-network-off", "Diese Version von todo kann sich nicht mit todo.service verbinden. Eventuell steht ein Update aus. Bitte versuchen Sie es später noch einmal."))
						FrameworkApplication.Current.Shutdown(-1)
					Case ConnectionStatus.Maintenance
						If Not pelnevio.Common.Utilities.DebugSettings.IgnoreMaintenanceStatus Then
							Await WaitForInteraction(MessageboxInteractor.OkOnly("Wartungsarbeiten", "progress-wrench", "Zur Zeit werden an todo.service Wartungsarbeiten durchgeführt." & Environment.NewLine &
																												   "Versuchen Sie es bitte später noch einmal." & Environment.NewLine & Environment.NewLine &
																												   "Sollte diese Meldung über einen längeren Zeitraum erscheinen, wenden Sie sich bitte an Ihre Kontaktperson bei pelnevio.net"))
							FrameworkApplication.Current.Shutdown()
						Else
							_Connected = ConnectionStatus.Connected
						End If
					Case ConnectionStatus.AuthenticationRequired
						i += 1
					' This branch also advances the counter. RetryConnection, NotConnected,
					' DoNotRetryConnection and Connected all land here, and the last two end the
					' loop through the condition below. AuthenticationRequired also advances the
					' counter, so those replies count toward the three attempts.
					Case Else
						i += 1
				End Select
			Loop While i <= 2 AndAlso Not (Connected = ConnectionStatus.Connected Or Connected = ConnectionStatus.DoNotRetryConnection)

			' Choosing Yes opens the settings dialog, applies the edits, and then calls _MainAsync
			' again, which starts over with a fresh counter. Any other choice exits with code -1.
			If Connected <> ConnectionStatus.Connected Then
				Dim options As New InteractionChoices({InteractionChoice.Yes, InteractionChoice.Cancel})
				Dim choice = Await WaitForInteraction(MessageboxInteractor.CustomDialog("Verbindung fehlgeschlagen", "Verbindung mit todo.service wiederholt fehlgeschlagen. Möchten Sie die Verbindungs-Einstellungen anpassen?", "server-network-off", options))
				If choice.Is(InteractionChoice.InteractionResults.Yes) Then
					Await WPFServiceLocator.CallDialogAsync(ViewApplicationSettings.Instance, Nothing).ContinueWith(AddressOf WPFServiceLocator.OnSystemSettingsEdited)

					Await Me._MainAsync()
				Else
					FrameworkApplication.Current.Shutdown(-1)
				End If

			Else

				' Server time is fetched only so the local and server clocks can be logged, once
				' in UTC and once in local time.
				Dim nowTime As WebClient.Communication.TimeRequest.Response

				nowTime = Await WPFServiceLocator.LoginService.GetTime()

				log.Debug($"UTC Lokale Zeit:{DateTime.UtcNow.ToString()} Serverzeit:{nowTime.ResponseSentTime.ToString()} Zeitzone: {nowTime.ServerTimeZone}", Nothing)
				log.Debug($"Lokale Zeit:{DateTime.Now.ToString()} Serverzeit:{nowTime.ResponseSentTime.ToLocalTime.ToString()} Zeitzone: {nowTime.ServerTimeZone}", Nothing)

				' Closes the progress dialog before the users are loaded and the login view is
				' shown.
				NotBusy()

				' Users are loaded before the login view appears.
				Await WPFServiceLocator.GetTodoUsersAsync()

				Try

					ShowLogin()

				Catch ex As Exception
					' Any failure while showing the login view is wrapped in a FrameworkException
					' that keeps the original as its inner exception.
					Throw New FrameworkException("Error loading project Information", ex)
				End Try
			End If

		End Function

		''' <summary>
		''' Runs after the login view finishes authenticating. The login counts as successful when
		''' an authorization response exists and the result is not Wrong. The order of steps
		''' matters: the current user is set before the token renewer reads the session, and the
		''' resource package must be loaded before its XAML is merged and the application is
		''' reported ready.
		''' </summary>
		Friend Async Sub HandleLogin(payloadData As FrameworkUser, loginResult As pelnevio.todoService.WebClient.Communication.LoginRequest.Response, authResult As pelnevio.todoService.WebClient.Communication.AuthorizationRequest.Response, loginToken As String, viewLoginHandler As ViewLoginHandler)
			If authResult IsNot Nothing AndAlso loginResult.AuthorizationResult <> PasswordMatchResults.Wrong Then
				log.Info("Login successful. Initializing TokenRenewer", Nothing)
				_LoginResult = loginResult.AuthorizationResult

				TodoServiceLocator.SetCurrentUser(payloadData)

				'Start Token Renewer
				TodoServiceLocator.GetService(Of TokenRenewer).Initialize(payloadData.ObjectID, authResult.KeyChain, loginToken, TodoServiceLocator.SessionContext.Project.DataCollectionName)


				log.Debug("Loading latest Resource Package", Nothing)
				' Stable clients load the newest Deployed package and Beta clients the newest Staged
				' package. Every other branch loads up to MAXDEVDEPLOYMENTSTAGE.
				If TodoServiceLocator.Branch = pelnevio.todoService.Common.Enumerations.Branches.Stable Then
					TodoServiceLocator.LoadedResourcePackage = Await TodoServiceLocator.ServiceDB.GetLatestResourcePackageAsync(TodoServiceLocator.SessionContext.Project.ObjectID, Enumerations.DeploymentStages.Deployed)
				ElseIf TodoServiceLocator.Branch = pelnevio.todoService.Common.Enumerations.Branches.Beta Then
					TodoServiceLocator.LoadedResourcePackage = Await TodoServiceLocator.ServiceDB.GetLatestResourcePackageAsync(TodoServiceLocator.SessionContext.Project.ObjectID, Enumerations.DeploymentStages.Staged)
				Else
					TodoServiceLocator.LoadedResourcePackage = Await TodoServiceLocator.ServiceDB.GetLatestResourcePackageAsync(TodoServiceLocator.SessionContext.Project.ObjectID, MAXDEVDEPLOYMENTSTAGE)
				End If
				' The version is passed through a lambda, so it is formatted only when the log
				' line is written.
				log.Info("Resource Package {0} loaded, adding to Dictionary", Function() {TodoServiceLocator.LoadedResourcePackage.Definition.StringVersion})

				AppInfo.ConfigurationInfo = TodoServiceLocator.LoadedResourcePackage.Definition.StringVersion
				' A Deployed package leaves ConfigurationInfoDetail untouched. Staged and
				' Development packages each get a note about their restricted availability.
				If TodoServiceLocator.LoadedResourcePackage.DeploymentStage = Enumerations.DeploymentStages.Staged Then AppInfo.ConfigurationInfoDetail = "Nur für Beta Clients verfügbar" _
								Else If TodoServiceLocator.LoadedResourcePackage.DeploymentStage = Enumerations.DeploymentStages.Development Then AppInfo.ConfigurationInfoDetail = "Nur für Entwicklerversion verfügbar"

				' The package's XAML resources are merged into the application resources before
				' OnApplicationReady is raised.
				FrameworkApplication.Current.Resources.MergedDictionaries.Add(WPFHelper.TryGetResourceDictionary(TodoServiceLocator.LoadedResourcePackage.XAMLResources, Nothing))
				FrameworkApplication.Current.OnApplicationReady()


				' The database sign-in comes first, because the project and user settings are
				' loaded after it.
				DBAccess.CosmosDBBase.SignIn(TodoAppInfos.FullAccessPoint, TodoServiceLocator.SessionContext.User.ObjectID, WPFServiceLocator.ClientSettings.ClientID.Value.ToString())
				Await WPFServiceLocator.ProjectSettings.Load()
				Await WPFServiceLocator.UserSettings.Load()

				WPFServiceLocator.TryPushCustomSettings()

				' These status changes move the login checklist forward: configuration succeeded,
				' then preloading runs. Preloading is skipped when the object cache has no
				' preloader.
				viewLoginHandler._LoadConfigurationStep.Status = ChecklistProgressbar.ProgressStati.Succeeded
				viewLoginHandler._PreloadStep.Status = ChecklistProgressbar.ProgressStati.Working
				If TodoServiceLocator.GetService(Of ServiceObjectCache).Preloader IsNot Nothing Then
					Await TodoServiceLocator.GetService(Of ServiceObjectCache).Preloader.StartLoading
				End If
				viewLoginHandler._PreloadStep.Status = ChecklistProgressbar.ProgressStati.Succeeded
				' _HandleLogin is marshalled to the UI thread because it shows message boxes and
				' replaces the main content.
				GalaSoft.MvvmLight.Threading.DispatcherHelper.CheckBeginInvokeOnUI(Sub() _HandleLogin(TodoServiceLocator.SessionContext.User, _LoginResult))
			Else
				' When the login fails, the configuration step is marked failed and _HandleLogin
				' still runs, receiving the payload user.
				viewLoginHandler._LoadConfigurationStep.Status = ChecklistProgressbar.ProgressStati.Failed

				GalaSoft.MvvmLight.Threading.DispatcherHelper.CheckBeginInvokeOnUI(Sub() _HandleLogin(payloadData, _LoginResult))
			End If

		End Sub


		''' <summary>
		''' Turns one connectivity check into a ConnectionStatus. Success logs the ping time, and
		''' the Development-branch flag is passed to the check. A ClientException is mapped by its
		''' error code: 4003 is retried, 4001 means Maintenance, 4002 means IncompatibleVersion and
		''' 4004 means AuthenticationRequired. For other codes, the user chooses between a retry and
		''' giving up.
		''' </summary>
		Private Async Function TryConnect(timeout As Integer) As Task(Of ConnectionStatus)
			Try
				Dim ping = Await WPFServiceLocator.LoginService.CheckConnectivity(timeout, TodoServiceLocator.Branch = pelnevio.todoService.Common.Enumerations.Branches.Development)
				log.Info("Service Responsetime: {0}ms", Function() {ping})
				Return ConnectionStatus.Connected

			Catch ce As ClientException
				Select Case ce.ErrorCode
					Case 4003
						log.Warn(ce, "Timeout on Connection", Nothing)
						Return ConnectionStatus.RetryConnection
					Case 4001
						Return ConnectionStatus.Maintenance
					Case 4002
						Return ConnectionStatus.IncompatibleVersion
					Case 4004
						Dim webex As Net.WebException = ce.InnerException
						MsgBox("Webexception: " & ce.ToString)
						Return ConnectionStatus.AuthenticationRequired
					Case Else
						' Answering Yes gives RetryConnection. Answering No gives
						' DoNotRetryConnection, which ends the loop in _MainAsync right away.
						If MsgBox($"Die Verbindung mit todo.service ist fehlgeschlagen. Eventuell wird der Dienst gerade hochgefahren.{Environment.NewLine} Möchten Sie es erneut versuchen?", MsgBoxStyle.YesNo Or MsgBoxStyle.Critical, "Verbindung fehlgeschlagen") = MsgBoxResult.Yes Then
							Return ConnectionStatus.RetryConnection
						Else
							Return ConnectionStatus.DoNotRetryConnection
						End If
				End Select
			Catch ex As Exception
				' Any other exception yields NotConnected. It is always logged.
				log.Error(ex, "Unexpected Error while Checking connectivity", Nothing)
				Return ConnectionStatus.NotConnected
			End Try
		End Function

		''' <summary>
		''' Confirmation requests from ConfirmableViewModelBase are handed to a message box
		''' confirmation, which reports its answer through the callback.
		''' </summary>
		Public Overrides Async Sub _GetConfirmation(subject As Object, callback As IConfirmer.ConfirmationCallback)
			Await MessageboxInteractor.Confirm(Me, subject, callback)
		End Sub

	End Class
End Namespace
