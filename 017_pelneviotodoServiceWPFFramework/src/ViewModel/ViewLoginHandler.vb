' A WPF view model that drives the login dialog. It remembers the last user email, checks a user
' with the login service, and picks or offers an access point. It then authorizes there and hands
' the result to the main view model. Progress is shown through four checklist steps whose items
' the LoginProgressSteps setter creates. For that reason the caller must assign LoginProgressSteps
' before StartLoginProgress and StartLogin. Any non-empty LoginProblemMessage ends the flow by
' clearing CurrentContent after a short delay.
Imports System.Collections.ObjectModel
Imports System.Security
Imports GalaSoft.MvvmLight.Command
Imports pelnevio.Common.Caching
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.WPFControls.ChecklistProgressbar
Imports pelnevio.todoService.Backend
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.ViewModel
Imports pelnevio.todoService.WebClient.Communication
Imports NLog

Namespace ViewModel
Public Class ViewLoginHandler
    Inherits pelnevio.Common.WPFControls.ConfirmableViewModelBase

    Private Shared ReadOnly log As LogService = New LogService(LogManager.GetCurrentClassLogger)

    ''' <summary>
    ''' Sentinel meaning "not loaded yet", so that an empty stored email can be told apart from an
    ''' email that has not been read.
    ''' </summary>
    Private Const NOTSET = "#notset#"

    Public ReadOnly Property DebugMode As Boolean
        Get
            Return WPFServiceLocator.IsInDeveloperMode
        End Get
    End Property

    Private _SelectedUser As UserShell
    ''' <summary>
    ''' The setter reads value.UserEmail, so value must not be Nothing. Through the UserEmail
    ''' setter, the chosen email is written to the developer setting as well as to the client
    ''' LastUserEmail setting.
    ''' </summary>
    Public Property SelectedUser As UserShell
        Get
            Return _SelectedUser
        End Get
        Set(value As UserShell)
            _SelectedUser = value

            UserEmail = value.UserEmail
            WPFServiceLocator.ClientSettings.LastUserEmail.Value = UserEmail
        End Set
    End Property

    Private _AvailableEMails As ObservableCollection(Of UserShell)
    Public ReadOnly Property AvailableEMails As ObservableCollection(Of UserShell)
        Get
            ' Loaded lazily on first read. The list is cached after that, so later changes in the
            ' locator are not picked up.
            If _AvailableEMails Is Nothing Then
                _AvailableEMails = WPFServiceLocator.AvailableEMails
                If _AvailableEMails IsNot Nothing AndAlso _AvailableEMails.Count > 0 Then
                    Try
                        ' Preselects the user whose email equals the remembered one, ignoring
                        ' case. If First finds no match it throws, and the catch then falls back
                        ' to the first entry of the list.
                        [Set](Function() SelectedUser, _SelectedUser, _AvailableEMails.First(Function(u) u.UserEmail.ToLower = WPFServiceLocator.ClientSettings.LastUserEmail.Value.ToLower))
                    Catch ex As Exception
                        [Set](Function() SelectedUser, _SelectedUser, _AvailableEMails.First)
                    End Try
                End If
            End If
            Return _AvailableEMails
        End Get
    End Property

    Public Property RememberUserEmail As Boolean

    Private _UserEmail As String = NOTSET
    Public Property UserEmail As String
        Get
            ' Resolved once from settings, on the first read after construction. In developer mode
            ' it comes from the developer setting. Otherwise it comes from the client setting, and
            ' a non-empty stored email also switches RememberUserEmail on.
            If _UserEmail = NOTSET Then

                If DebugMode Then
                    _UserEmail = WPFServiceLocator.DevSettings.LastDevUserEmail.Value
                Else
                    _UserEmail = WPFServiceLocator.ClientSettings.LastUserEmail.Value
                    If _UserEmail <> "" Then
                        RememberUserEmail = True
                        RaisePropertyChanged("RememberUserEmail")
                    End If
                End If

            End If
            Return _UserEmail
        End Get
        Set(value As String)
            _UserEmail = value
            ' Every assignment is also persisted to the developer setting, whatever the mode.
            WPFServiceLocator.DevSettings.LastDevUserEmail.Value = _UserEmail
            RaisePropertyChanged("UserEmail")
        End Set
    End Property

    Public ReadOnly Property AccessPointName As String
        Get
            Return TodoAppInfos.FullAccessPoint
        End Get
    End Property

    Public ReadOnly Property ClientID As String
        Get
            Return WPFServiceLocator.ClientSettings.ClientID.Value.ToString
        End Get
    End Property

    Public ReadOnly Property ClientIDShort As String
        Get
            ' Joins the first four and last four characters of the client ID with a dash, in upper
            ' case. For example "abcd1234-…-ef567890" becomes "ABCD-7890".
            Return (Left(ClientID, 4) & "-" & Right(ClientID, 4)).ToUpper
        End Get
    End Property

    Private Sub SelectAccessPoint(ai As AccessInformation)
        ' Shows the access point chooser in place of the progress list and gives it a reference to
        ' this handler.
        CurrentContent = New ViewAccessPointSelectionHandler(ai, WorkspaceContext, Nothing) With {.LoginHandler = Me}
    End Sub

    ''' <summary>
    ''' Set by GetDeveloperToken. LoginAtAccessPoint reads its UserID when the password step was
    ''' skipped.
    ''' </summary>
    Private DeveloperUserHandShake As HandshakeRequest.Response

    Friend Async Function GetDeveloperToken() As Task(Of String)
        ' Handshakes for a fixed developer account, then hashes a fixed passphrase with the salt
        ' that the server returned.
        DeveloperUserHandShake = Await WPFServiceLocator.LoginService.Handshake("developer@vendor.example")

        Return TodoServiceLocator.Hasher.GetHash("DEVELOPER_PASSWORD".ToSecureString, New Guid(DeveloperUserHandShake.UserSalt))

    End Function

    ''' <summary>
    ''' Nothing here means no password was entered. StartLogin and LoginAtAccessPoint both branch on
    ''' this.
    ''' </summary>
    Private _SecurePassword As SecureString
    Private _LoginResult As LoginRequest.Response
    Private _LoginToken As String

    ''' <summary>
    ''' Runs as Async Sub, so callers cannot await it, and errors surface only as the wrapped
    ''' SecurityException thrown from the continuation. It expects StartLoginProgress to have run so
    ''' that the step items exist.
    ''' </summary>
    Friend Async Sub StartLogin(src As SecureString)
        Try
            _SecurePassword = src

            Dim handshake = Await WPFServiceLocator.LoginService.Handshake(UserEmail)

            Select Case handshake.LoginAttemptResult
                Case HandshakeRequest.Response.LoginAttemptResults.UserNotFound
                    ' Assigning a non-empty message triggers CancelLogin through the property
                    ' setter.
                    LoginProblemMessage = "Dieser Benutzer wurde nicht gefunden"
                    _ConnectToServerStep.Status = ProgressStati.Failed
                    Return
                Case HandshakeRequest.Response.LoginAttemptResults.UserNotAuthorized
                    _ConnectToServerStep.Status = ProgressStati.Failed
                    LoginProblemMessage = "Sie sind nicht berechtigt zur Anmeldung"
                    Return
                Case HandshakeRequest.Response.LoginAttemptResults.AwaitingPassword

                    _ConnectToServerStep.Status = ProgressStati.Succeeded
                    _CheckPasswortStep.Status = ProgressStati.Working

                    ' Without a password, login goes ahead only when the debug skip flag is set.
                    ' It then uses the developer token and calls Login without a token.
                    If _SecurePassword Is Nothing Then
                        If pelnevio.Common.Utilities.DebugSettings.SkipLoginPassword Then
                            log.Debug("Logging in user without Password Check!!")
                            _LoginToken = Await GetDeveloperToken()
                            _LoginResult = Await WPFServiceLocator.LoginService.Login(handshake.UserID)
                        End If
                    Else
                        ' The password is hashed with the per-user salt from the handshake. The
                        ' same token is kept for the later Authorize call.
                        _LoginToken = TodoServiceLocator.Hasher.GetHash(_SecurePassword, New Guid(handshake.UserSalt))
                        _LoginResult = Await WPFServiceLocator.LoginService.Login(handshake.UserID, _LoginToken)
                    End If

                Case Else
                    ' Any other handshake result stops the flow without a message, and the step
                    ' statuses stay as they are.
                    Return
            End Select

            Select Case _LoginResult.AuthorizationResult
                Case pelnevio.Common.Utilities.PasswordMatchResults.Wrong, pelnevio.Common.Utilities.PasswordMatchResults.UnknownUser

                    _CheckPasswortStep.Status = ProgressStati.Failed

                    ' Even a wrong password or an unknown user is passed to the main view model,
                    ' with Nothing for the authorization, so it can react to the failure.
                    WPFServiceLocator.MainViewModel.HandleLogin(_LoginResult.UserInfo, _LoginResult, Nothing, _LoginToken, Me)

                Case Else
                    _CheckPasswortStep.Status = ProgressStati.Succeeded

                    TodoServiceLocator.SetCurrentUser(_LoginResult.UserInfo)

                    Dim ai As New AccessInformation(_LoginResult.AccessInfo)
                    ' The number of access points decides the path. Zero sets a message, which
                    ' cancels the login. One logs in directly. More than one opens the chooser,
                    ' unless developer mode has an automatic selection configured.
                    Select Case ai.AccessPoints.Count
                        Case 0 : LoginProblemMessage = "Mit diesem Benutzer sind keine Desktop-Zugriffspunkte verknüpft"
                        Case 1 : LoginAtAccessPoint(ai.AccessPoints.First)
                        Case Else
                            If WPFServiceLocator.IsInDeveloperMode Then
                                If pelnevio.Common.Utilities.DebugSettings.AutomaticAccessPointSelection <> "" Then
                                    ' The configured value is matched exactly against each access
                                    ' point's FullURI.
                                    Dim selap = ai.AccessPoints.FirstOrDefault(Function(ap) ap.FullURI = pelnevio.Common.Utilities.DebugSettings.AutomaticAccessPointSelection)
                                    If selap IsNot Nothing Then
                                        LoginAtAccessPoint(selap)
                                    End If
                                Else
                                    SelectAccessPoint(ai)
                                End If
                            Else
                                SelectAccessPoint(ai)
                            End If
                    End Select


            End Select
        Catch ex As Exception
            Throw New pelnevio.Common.Utilities.SecurityException("Error while requesting UserData", ex)
        End Try

    End Sub

    Private _CurrentContent As Object
    ''' <summary>
    ''' Holds whatever the dialog currently shows: the progress list, the access point chooser, or
    ''' Nothing after a cancel.
    ''' </summary>
    Public Property CurrentContent As Object
        Get
            Return _CurrentContent
        End Get
        Set(value As Object)
            [Set](Function() CurrentContent, _CurrentContent, value)
        End Set
    End Property

    Friend _ConnectToServerStep As pelnevio.Common.WPFControls.ChecklistProgressbar.ChecklistItem
    Friend _CheckPasswortStep As pelnevio.Common.WPFControls.ChecklistProgressbar.ChecklistItem
    Friend _LoadConfigurationStep As pelnevio.Common.WPFControls.ChecklistProgressbar.ChecklistItem
    Friend _PreloadStep As pelnevio.Common.WPFControls.ChecklistProgressbar.ChecklistItem

    Public Sub StartLoginProgress()

        ' LoginProgressSteps must already be assigned, because its setter creates the step fields
        ' that are used here and in StartLogin.
        CurrentContent = LoginProgressSteps

        LoginProgressSteps.Run()

        _ConnectToServerStep.Status = ProgressStati.Working
    End Sub

    Private _LoginProgressSteps As pelnevio.Common.WPFControls.ChecklistProgressbar.ChecklistItemCollection
    Public Property LoginProgressSteps As pelnevio.Common.WPFControls.ChecklistProgressbar.ChecklistItemCollection
        Get
            Return _LoginProgressSteps
        End Get
        Set(value As pelnevio.Common.WPFControls.ChecklistProgressbar.ChecklistItemCollection)

            ' Each assignment appends these four items to the given collection before storing it.
            ' Assigning the same collection again would add the steps twice.
            _ConnectToServerStep = value.AddItem("Verbinde mit todo.service", "", 1, 1)
            _CheckPasswortStep = value.AddItem("Überprüfe Kennwort", "", 1, 1)
            _LoadConfigurationStep = value.AddItem("Lade Konfiguration und Arbeitsbereich", "", 1, 1)
            _PreloadStep = value.AddItem("Synchronisiere lokalen Zwischenspeicher", "", 1, 1)

            [Set](Function() LoginProgressSteps, _LoginProgressSteps, value)
        End Set
    End Property

    Private _LoginProblemMessage As String
    Public Property LoginProblemMessage() As String
        Get
            Return _LoginProblemMessage
        End Get
        Set(ByVal value As String)
            [Set](Function() LoginProblemMessage, _LoginProblemMessage, value)

            ' In VB, Nothing compares equal to "", so clearing the message with either value does
            ' not cancel.
            If value <> "" Then
                CancelLogin()
            End If
        End Set
    End Property
    Public Sub New()
        MyBase.New(Nothing)

        ' The remember flag starts from the saved preference. The UserEmail getter may later force
        ' it on.
        RememberUserEmail = WPFServiceLocator.ClientSettings.SaveLastUserEmail.Value
        _UserEmail = NOTSET
        FocusedContent = True
        DesiredWidth = 450
    End Sub

    ''' <summary>
    ''' Called by StartLogin, or through the handler reference that SelectAccessPoint passes to the
    ''' chooser. It relies on _LoginToken and _LoginResult having been set by StartLogin.
    ''' </summary>
    Public Async Sub LoginAtAccessPoint(selectedAccessPoint As AccessPointInfo)
        Try
            _LoadConfigurationStep.Status = ProgressStati.Working

            log.Info("Loading Project Configuration")
            Dim ap = Await WPFServiceLocator.LoginService.GetProjectInfo(selectedAccessPoint.Project.OrderNumber, selectedAccessPoint.AccessPoint.AccessPointURI)
            ' The project and access point are stored in the session context first, because the
            ' Authorize call below reads them back from there.
            TodoServiceLocator.SessionContext.Project = ap.Project
            TodoServiceLocator.SessionContext.AccessPoint = ap.AccessPoint

            log.Debug("Authorizing")
            Dim x As AuthorizationRequest.Response
            ' The same condition as the skip-password branch in StartLogin. It authorizes as the
            ' developer account instead of the session user.
            If _SecurePassword Is Nothing AndAlso DebugSettings.SkipLoginPassword Then
                x = Await WPFServiceLocator.LoginService.Authorize(DeveloperUserHandShake.UserID, _LoginToken, TodoServiceLocator.SessionContext.AccessPoint.ObjectID, TodoServiceLocator.SessionContext.Project.DataCollectionName, TodoServiceLocator.SessionContext.SessionID)
            Else
                x = Await WPFServiceLocator.LoginService.Authorize(TodoServiceLocator.SessionContext.User.ObjectID, _LoginToken, TodoServiceLocator.SessionContext.AccessPoint.ObjectID, TodoServiceLocator.SessionContext.Project.DataCollectionName, TodoServiceLocator.SessionContext.SessionID)
            End If

            Select Case x.AuthorizationResult
                Case AuthorizationResults.UserNotFound : _LoadConfigurationStep.Status = ProgressStati.Failed : LoginProblemMessage = "Dieser Benutzer wurde nicht gefunden"
                Case AuthorizationResults.UserIsNotAuthorized : _LoadConfigurationStep.Status = ProgressStati.Failed : LoginProblemMessage = "Dieser Benutzer ist nicht authorisiert"
                Case Else

                    ' Outside developer mode the remembered email is stored, or cleared to "" when
                    ' RememberUserEmail is off. The settings are then saved in either case.
                    If Not WPFServiceLocator.IsInDeveloperMode Then
                        If RememberUserEmail Then
                            WPFServiceLocator.ClientSettings.LastUserEmail.Value = UserEmail
                        Else
                            WPFServiceLocator.ClientSettings.LastUserEmail.Value = ""
                        End If
                    End If

                    WPFServiceLocator.SaveClientSettings()

                    log.Debug("Logging in")
                    WPFServiceLocator.MainViewModel.HandleLogin(TodoServiceLocator.SessionContext.User, _LoginResult, x, _LoginToken, Me)

            End Select
        Catch ex As Exception
            Throw New FrameworkException("Error while connecting to AccessPoint", ex)
        Finally
            ' Runs on success, on failure and on exceptions alike, so the busy state is always
            ' released.
            NotBusy()
        End Try

    End Sub

    Public Async Sub CancelLogin()
        ' The one-second wait leaves the failure message and the failed step visible before the
        ' content is cleared.
        Await Task.Delay(1000)
        CurrentContent = Nothing
    End Sub

End Class

End Namespace
