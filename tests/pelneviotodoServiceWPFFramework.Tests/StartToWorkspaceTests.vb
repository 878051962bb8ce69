Imports System.Configuration
Imports System.Net.Http
Imports System.Security
Imports GalaSoft.MvvmLight.Messaging
Imports Newtonsoft.Json.Linq
Imports pelnevio.Common.DBAccess
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.Utilities.DataModel
Imports pelnevio.todoService
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.DBAccess
Imports pelnevio.todoService.Definition
Imports pelnevio.todoService.WebClient
Imports pelnevio.todoService.WebClient.Communication

''' <summary>
''' The program's way from its start to the workspace (017 MainViewModelBase: the service users
''' before the login screen, the login of ViewLoginHandler, then HandleLogin and the customer
''' workspace), through its own calls below WPF, against the stand-ins as they start
''' (stubs/cosmosdb, stubs/todoservice). Addresses come from COSMOSDB_ENDPOINT, COSMOSDB_KEY and
''' TODOSERVICE_URL; the password peppers from the program's configuration.
''' </summary>
Public Class StartToWorkspaceTests
    Private Shared ReadOnly CosmosEndpoint As String = If(Environment.GetEnvironmentVariable("COSMOSDB_ENDPOINT"), "https://127.0.0.1:8081/")
    Private Shared ReadOnly CosmosKey As String = If(Environment.GetEnvironmentVariable("COSMOSDB_KEY"), "c3RhbmQtaW4tY29zbW9zLWRiLW1hc3Rlci1rZXktZm9yLXRlc3Rz")
    Private Shared ReadOnly ServiceUrl As String = If(Environment.GetEnvironmentVariable("TODOSERVICE_URL"), "http://127.0.0.1:5710/")
    ''' <summary>The query of WPFServiceLocator.GetTodoUsersAsync.</summary>
    Private Const EmailQuery As String = "SELECT c._INF.DocumentID, c._DAT.UserEmail,c._DAT.UserName FROM c WHERE c._DAT.UserEmail!=null AND  ENDSWITH(c._INF.DefinitionID,""FrameworkUser"") AND c._INF.DocumentStatus = 1 ORDER BY c._DAT.UserEmail"

    Private ReadOnly Client As New TodoConnectClient(TodoServiceLocator.Hasher, New TodoConnectClient.Config(New Uri(ServiceUrl)) With {.ProxySettings = New ProxySettings})
    Private ReadOnly Service As ServiceDB

    Public Sub New()
        ' As the program starts: its stored objects, the peppers of its configuration, and the
        ' service database with the master key until the login (017 OnStartup, WPFServiceLocator).
        If Not InternalDBDocument.TypeAssemblies.Contains(GetType(ProjectResources).Assembly) Then InternalDBDocument.TypeAssemblies.Add(GetType(ProjectResources).Assembly)
        Dim config = ConfigurationManager.OpenMappedExeConfiguration(New ExeConfigurationFileMap With {
            .ExeConfigFilename = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "pelneviotodoWPF.exe.config")}, ConfigurationUserLevel.None).AppSettings.Settings
        TodoServiceLocator._Register(Of EscalatingPasswordChecker.Config)(Function() New EscalatingPasswordChecker.Config With {
            .Peppers = {New Guid(config("PrimaryPepper").Value), New Guid(config("SecondaryPepper").Value), New Guid(config("TertiaryPepper").Value)}})
        CosmosDBFactoryBase.ConnectionSetting.EnableEndpointDiscovery = False
        Service = New ServiceDB(New ServiceDB.Config With {.Connector = New CosmosDBMaster(CosmosEndpoint, CosmosKey) With {.HttpHandler = AcceptStandInCertificate()}}, NoCache.Singleton, Nothing)
    End Sub

    Private Shared Function AcceptStandInCertificate() As HttpMessageHandler
        Return New HttpClientHandler() With {.ServerCertificateCustomValidationCallback = Function(m, c, ch, e) True}
    End Function

    Private Shared Function Secure(text As String) As SecureString
        Return New Net.NetworkCredential("", text).SecurePassword
    End Function

    ''' <summary>ViewLoginHandler.StartLogin: the handshake, then the password's hash with the user's salt.</summary>
    Private Async Function LoginAsync(email As String, password As String) As Task(Of (Token As String, Login As LoginRequest.Response))
        Dim handshake = Await Client.Handshake(email)
        Assert.Equal(HandshakeRequest.Response.LoginAttemptResults.AwaitingPassword, handshake.LoginAttemptResult)
        Dim token = TodoServiceLocator.Hasher.GetHash(Secure(password), New Guid(handshake.UserSalt))
        Return (token, Await Client.Login(handshake.UserID, token))
    End Function

    <Fact>
    Public Async Function AnnaReachesTheWorkspaceOfP1001() As Task
        Dim users = JArray.Parse(Await Service.QueryJsonString(EmailQuery))
        Assert.Contains(users, Function(u) u.Value(Of String)("UserName") = "Anna Muster")

        Dim l = Await LoginAsync("anna.muster@example.test", "Sommer-2026!")
        Assert.Equal(PasswordMatchResults.Correct, l.Login.AuthorizationResult)
        ' The old-password check of the password changer reads the hash and salt handed out.
        Assert.Equal(PasswordMatchResults.Correct, l.Login.UserInfo.MatchPassword(Secure("Sommer-2026!"), TodoServiceLocator.PasswordMatcher))
        Dim selected = New AccessInformation(l.Login.AccessInfo).AccessPoints.Single()
        Dim session = TodoServiceLocator.SessionContext
        session.User = l.Login.UserInfo
        Dim info = Await Client.GetProjectInfo(selected.Project.OrderNumber, selected.AccessPoint.AccessPointURI)
        session.Project = info.Project
        session.AccessPoint = info.AccessPoint
        Dim auth = Await Client.Authorize(session.User.ObjectID, l.Token, session.AccessPoint.ObjectID, session.Project.DataCollectionName, session.SessionID)
        Assert.Equal(AuthorizationResults.UserIsAuthorized, auth.AuthorizationResult)

        ' HandleLogin: the token renewer, the package that a Stable client loads and its definition
        ' (WPFEnvironment), then the access point's workspace, whose menu opens a library of a
        ' record type of that definition (the library's view model types need WPF, so the menu's
        ' XML is read here).
        Dim renewer As New TokenRenewer(Client)
        renewer.Initialize(session.User.ObjectID, auth.KeyChain, l.Token, session.Project.DataCollectionName)
        Dim package = Await Service.GetLatestResourcePackageAsync(session.Project.ObjectID, Enumerations.DeploymentStages.Deployed)
        Dim definition = XMLHelper.DeserializeFromString(Of DefinitionCollection)(package.Definition.XMLBody)
        definition.Prepare()
        Dim library = XElement.Parse(session.AccessPoint.XMLBody).Descendants("ViewModel").Single()
        Dim recordType = DirectCast(definition.GetDefinitions(library.Attribute("ObjectTypes").Value).Single(), DefinitionWithItems)

        ' The customer workspace: a new record of that type saved in the project's data collection
        ' with the data token and read back, and the session with its ping. The models come from
        ' the package's definition, which the program's resource provider takes from WPFEnvironment.
        CosmosDBBase.SignIn(TodoAppInfos.FullAccessPoint, session.User.ObjectID, Guid.NewGuid().ToString())
        Dim models As New DataModelProvider(New StaticResourceProvider(definition))
        Dim customers As New CustomerDB(New CustomerDB.Config With {
            .Connector = New CosmosDBClient(CosmosEndpoint, AddressOf renewer.RenewDataToken) With {.HttpHandler = AcceptStandInCertificate()},
            .CollectionName = session.Project.DataCollectionName, .ModelProvider = models}, NoCache.Singleton, Messenger.Default)
        Dim data As New TodoObjectModel(Await recordType.DataScaffoldAsync(New BasicDefaultValueProvider))
        data.SetValue("title", "Dach prüfen")
        Dim record = models.CreateServiceObjectNew(recordType, data.GetJObject())
        Dim saved = Await customers.SaveAsync(record)
        Assert.True(saved.Success, saved.LastException?.ToString())
        Dim loaded = Await customers.LoadAsync(New DatabaseObjectIdentity With {.DocumentID = record.CurrentID.DocumentID})
        Assert.Equal("Dach prüfen", New TodoObjectModel(loaded.Data).GetValue(Of String)("title"))
        ' The watcher starts after the first ping has answered.
        customers.StartSession(session.SessionID)
        Dim deadline = Date.Now.AddSeconds(20)
        While customers.DatabaseWatcher Is Nothing AndAlso Date.Now < deadline
            Await Task.Delay(100)
        End While
        Assert.NotNull(customers.DatabaseWatcher)
        customers.DatabaseWatcher.IsWatching = False
    End Function

    ''' <summary>
    ''' A user made as an administrator makes one (ViewFrameworkUser), who changes the password as
    ''' the password changer does (SetNewPassword on the logged-in user, saved by ViewUserData).
    ''' </summary>
    <Fact>
    Public Async Function PasswordChangedInTheProgramCountsAtTheNextLogin() As Task
        CosmosDBBase.SignIn(TodoAppInfos.FullAccessPoint, Guid.Empty.ToString(), Guid.NewGuid().ToString())
        Dim email = $"{Guid.NewGuid():N}@example.test"
        Dim user As New FrameworkUser With {.UserName = "Neu", .UserEmail = email, .Roles = "user",
            .ParentID = (Await Client.GetProjectInfo("P-1001", "desktop")).Project.ObjectID}
        user.OverridePassword(Secure("Alt-2026!"), TodoServiceLocator.PasswordMatcher)
        Assert.True((Await Service.SaveAsync(New InternalDBDocument(user))).Success)

        Dim first = (Await LoginAsync(email, "Alt-2026!")).Login
        Assert.True(first.UserInfo.SetNewPassword(Secure("Alt-2026!"), Secure("Neu-2026!"), TodoServiceLocator.PasswordMatcher))
        Assert.True((Await Service.SaveAsync(New InternalDBDocument(first.UserInfo))).Success)

        Assert.Equal(PasswordMatchResults.Wrong, (Await LoginAsync(email, "Alt-2026!")).Login.AuthorizationResult)
        Assert.Equal(PasswordMatchResults.Correct, (Await LoginAsync(email, "Neu-2026!")).Login.AuthorizationResult)
    End Function
End Class
