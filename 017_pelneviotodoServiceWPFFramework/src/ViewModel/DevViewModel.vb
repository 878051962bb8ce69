' Defines the view models for a developer-mode start of the WPF client. DevViewModel registers the
' services, including a Cosmos DB connector and a customer collection fixed to "DevTest". It then
' gates startup behind a password-and-token dialog (DevLogin) that allows a limited number of
' tries before loading a DeveloperWorkspace. OwnDefinitionView lazily loads a resource provider's
' root definitions and reloads them on refresh. ExceptionView and CreateCollectionView are thin
' view models that wrap an exception and the inputs for a new collection.
Imports pelnevio.todoService.DBAccess
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Common.Authentication
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.ViewModel
Imports pelnevio.todoService.Definition
Imports System.Reflection
Imports pelnevio.Common.DBAccess
Imports System.Net.Http
Imports pelnevio.Common.WPFControls
Imports System.Threading.Tasks
Imports pelnevio.Common.Logging
Imports System.Windows
Imports System.Windows.Controls

Namespace ViewModel
Public Class OwnDefinitionView
    Inherits ConfirmableObservableViewModelBase(Of ServiceResourceProvider)

    Sub New(modelObject As ServiceResourceProvider, displayContext As WorkspaceContext, desc As ViewModelDescriptorBase)
        MyBase.New(modelObject, displayContext, desc)

    End Sub

    ''' <summary>
    ''' Created on first access, so the load delegate is bound only once and every later read shares
    ''' the same loader and its cached result.
    ''' </summary>
    Private _RootDefinitionAsync As AsyncValue(Of DefinitionCollection)
    Public ReadOnly Property RootDefinitionAsync As AsyncValue(Of DefinitionCollection)
        Get
            If IsNothing(_RootDefinitionAsync) Then
                _RootDefinitionAsync = New AsyncValue(Of DefinitionCollection)(AddressOf LoadDefinitionAsync)
            End If

            Return _RootDefinitionAsync
        End Get
    End Property

    Private _ExceptionViewer As ExceptionView
    Public ReadOnly Property ExceptionViewer As ExceptionView
        Get
            If IsNothing(_ExceptionViewer) Then
                ' The error is read once, when the view is first built; if
                ' Target.LastCompilationError later returns another object, this cached view still
                ' shows the earlier one.
                _ExceptionViewer = New ExceptionView(Target.LastCompilationError, WorkspaceContext, Nothing)
            End If

            Return _ExceptionViewer
        End Get
    End Property

    Private Async Function LoadDefinitionAsync() As Task(Of DefinitionCollection)
        Return Await Target.GetRootDefinitionAsync()
    End Function

    Protected Overrides Async Function _RefreshAsync() As Task(Of Boolean)
        ' The provider cache is purged before the loader is reset, so the following load fetches
        ' fresh definitions rather than the cached collection.
        Target.PurgeCache()
        RootDefinitionAsync.Reset()

        Return Await RootDefinitionAsync.LoadNowAsync(False)
    End Function

End Class

Public Class ExceptionView
    Inherits ConfirmableViewModelBase(Of FrameworkException)

    Sub New(modelObject As FrameworkException, displayContext As WorkspaceContext, desc As ViewModelDescriptorBase)
        MyBase.New(modelObject, displayContext, desc)

    End Sub

End Class

Public Class DevViewModel
    Inherits MainViewModelBase

    Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger())

    ''' <summary>
    ''' Every CustomerDB.Config built by the registration below points at this collection name.
    ''' </summary>
    Private DevCollectionName As String = "DevTest"

    Public Overrides Sub RegisterServices()
        WPFServiceLocator.Register(Of DataModelProvider)()
        CosmosDBFactoryBase.ConnectionSetting = WPFServiceLocator.ClientConnectionSetting.DatabaseConnection
        ' The connector's HTTP handler comes from the client's proxy setting, so database traffic
        ' follows the configured proxy.
        WPFServiceLocator.Register(Of CosmosDBMaster)(Function() New CosmosDBMaster(FrameworkConfig.ServiceEndpointURI, FrameworkConfig.GetMasterKey()) With {.HttpHandler = WPFServiceLocator.ClientConnectionSetting.Proxy.GetHandler(WebClient.ProxySettings.ProxyUses.All)})
        WPFServiceLocator.Register(Of CustomerDB.Config)(Function() New CustomerDB.Config With {.CollectionName = DevCollectionName, .Connector = TodoServiceLocator.GetService(Of CosmosDBMaster)})
        WPFServiceLocator.Register(Of ServiceDB.Config)(Function() New WPFServiceLocator.SystemDBConfiguration())
        WPFServiceLocator.Register(Of IResourceProvider, TestResourceProvider)()
        WPFServiceLocator.Register(Of Assembly)(Function() Assembly.GetExecutingAssembly())
        WPFServiceLocator.Register(Of IUserInteraction, NoInteraction)()
        WPFServiceLocator.Register(Of WorkspaceContext)(Function() New WorkspaceContext(True) With {.WorkspaceMode = WorkspaceModes.Normal})

        ' The workspace is produced by calling LoadWorkspace on the main view model at resolve
        ' time, which also performs the database sign-in.
        WPFServiceLocator.Register(Of DeveloperWorkspace)(Function() WPFServiceLocator.MainViewModel.LoadWorkspace)

        RegisterViewWorkspace()
    End Sub

    ''' <summary>
    ''' Overridable so a derived view model can register a different ViewWorkspaceBase; the default
    ''' wraps the registered DeveloperWorkspace and WorkspaceContext.
    ''' </summary>
    Protected Overridable Sub RegisterViewWorkspace()
        WPFServiceLocator.Register(Of ViewWorkspaceBase)(Function() New ViewDeveloperWorkspace(TodoServiceLocator.GetService(Of DeveloperWorkspace), TodoServiceLocator.GetService(Of WorkspaceContext), Nothing))
    End Sub

    Protected Overrides Async Function _MainAsync() As Task
        ' AndAlso short-circuits, so the login dialog is shown only in developer mode; a failed or
        ' cancelled login, or normal mode, shuts the application down.
        If WPFServiceLocator.IsInDeveloperMode AndAlso Await DeveloperLogin() Then
            GoToWorkSpace()
        Else
            Application.Current.Shutdown()
        End If
    End Function

    ''' <summary>
    ''' Busy-overlay dialog that collects a password and a one-time token, with OK and Cancel
    ''' choices; it is disposed after each attempt so the password box is cleared.
    ''' </summary>
    Class DevLogin
        Inherits BusyViewBase
        Implements IDisposable

        Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger())

        Private Shared _Salt As Guid = New Guid("{19029DF5-C501-4737-BDCE-11F39BDFCC3D}")

        Sub New()
            BusyFooter = New InteractionChoices({InteractionChoices.InteractionChoice.OK, InteractionChoices.InteractionChoice.Cancel})
            BusyHeader = New IconContent With {.Content = "Entwicklerlogin aktiviert", .IconName = "flask"}

            _PwBox = New PasswordBox
            _AuthBox = New TextBox

            Dim cont As New StackPanel()
            cont.Children.Add(New TextBlock With {.Text = "Durch gedrückt halten der linken Shift-Taste während des Startens wurde der Entwicklermodus aktiviert." & Environment.NewLine & "Bitte authentifizieren Sie sich, um fortzufahren.", .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(4)})
            cont.Children.Add(New LabeledPanel With {.Header = "Kennwort:", .Content = _PwBox, .Margin = New Thickness(4)})
            cont.Children.Add(New LabeledPanel With {.Header = "Token (Authy):", .Content = _AuthBox, .Margin = New Thickness(4)})
            BusyContent = cont
        End Sub

        Private _PwBox As PasswordBox
        Private _AuthBox As TextBox

        Private disposedValue As Boolean

        ''' <summary>
        ''' Only an explicit Dispose clears the password box; disposedValue is set either way, so a
        ''' second call does nothing.
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not disposedValue Then
                If disposing Then
                    _PwBox.Clear()
                    _PwBox = Nothing
                End If
            End If
            disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(disposing:=True)
        End Sub

        Async Function ValidateAsync() As Task(Of Boolean)
            ' The secure password is hashed with the fixed salt and compared to a stored hash; a
            ' mismatch returns False before any token request is made.
            If Not (TodoServiceLocator.Hasher.GetHash(_PwBox.SecurePassword, _Salt) = "<developer-password-hash>") Then
                log.Debug("wrong developer password")
                Return False
            End If

            Using A As New Common.Authentication.Authy(Nothing)
                Dim a_res As AuthenticationResponse = Await A.AuthenticateAsync(New Common.Authentication.Authy.Info With {.UserID = "<authy-user-id>", .Token = _AuthBox.Text})
                ' Both checks must pass: the token is verified only after the password hash
                ' matches.
                Return a_res.IsAuthenticated
            End Using
        End Function

    End Class

    ''' <summary>
    ''' Gives at most MAX_COUNT tries. Example: five wrong entries decrement cycles 5→4→3→2→1→0, and
    ''' a message follows each one, the last reporting 0 tries left; the loop then ends and False is
    ''' returned.
    ''' </summary>
    Private Async Function DeveloperLogin() As Task(Of Boolean)
        Const MAX_COUNT = 5
        Dim noerror As Boolean = False
        Dim cycles As Integer = MAX_COUNT

        Do
            ' A fresh dialog is built for each attempt, so earlier input never carries over.
            Using DL As New DevLogin
                Select Case (Await WaitForInteraction(DL)).ID
                    Case InteractionChoices.InteractionChoice.OK.ID
                        noerror = Await DL.ValidateAsync
                    Case Else
                        ' Cancel or any other choice forces cycles to zero, which skips the
                        ' failure message and ends the loop at once.
                        cycles = 0
                        noerror = False
                End Select
            End Using

            ' The message is shown only for a failed OK attempt, because cancelling has already
            ' set cycles to zero.
            If Not noerror And cycles > 0 Then
                cycles -= 1
                Await WaitForInteraction(MessageboxInteractor.OkOnly("Authentifizierung fehlgeschlagen", "shield-key", $"Kennwort oder Auth-Token falsch. Sie haben noch {cycles} Versuche übrig"))
            End If


        Loop Until noerror Or cycles = 0

        Return noerror
    End Function

    Public Overrides Function LoadWorkspace() As WorkspaceBase
        log.Info("Loading Developer Workspace")

        ' The sign-in has to come before StartSession, which runs against the service database.
        CosmosDBBase.SignIn(TodoAppInfos.FullAccessPoint, Guid.Empty.ToString, WPFServiceLocator.ClientSettings.ClientID.Value.ToString())
        TodoServiceLocator.ServiceDB.StartSession(TodoServiceLocator.SessionContext.SessionID)

        Return New DeveloperWorkspace
    End Function

    Protected Overrides Function _GetWordTemplates() As ViewDocumentAttachments
        ' No Word templates are supplied in developer mode.
        Return Nothing
    End Function

    Protected Overrides Function _GetGlobalAttachments() As ViewDocumentAttachments
        Return WPFServiceLocator.GeneralServiceAttachments
    End Function

End Class


''' <summary>
''' Holds the user's input for creating a collection; by default it has no dedicated throughput, and
''' the throughput value is 400.
''' </summary>
Public Class CreateCollectionView
    Inherits ConfirmableViewModelBase

    Sub New()
        MyBase.New(Nothing)

    End Sub

    Public Property CollectionName As String
    Public Property HasOwnThroughput As Boolean = False
    Public Property ProvisionedThroughput As Integer = 400

End Class

End Namespace
