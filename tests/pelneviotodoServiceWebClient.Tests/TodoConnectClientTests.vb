Imports System.Net.Http
Imports System.Text
Imports pelnevio.Common.DBAccess.CosmosDBAccessProvider
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.DBAccess
Imports pelnevio.todoService.WebClient.Communication

''' <summary>
''' Runs TodoConnectClient against the todo service stand-in (stubs/todoservice/start.sh), whose
''' address is the environment variable TODOSERVICE_URL, else http://127.0.0.1:5710/. The token
''' tests also need the Cosmos DB stand-in that it issues permissions from.
''' </summary>
Public Class TodoConnectClientTests
    Implements IDisposable

    Private Shared ReadOnly BaseUrl As String = If(Environment.GetEnvironmentVariable("TODOSERVICE_URL"), "http://127.0.0.1:5710/")
    ''' <summary>
    ''' This user has an access point in project P-1001, which LoginAsync, the handshake test and
    ''' the authorization tests all depend on.
    ''' </summary>
    Private Const Email = "anna.muster@example.test"
    ''' <summary>
    ''' BreachedPasswordIsFound expects this password not to be reported as breached.
    ''' </summary>
    Private Const Password = "Sommer-2026!"

    Private ReadOnly _Client As New TodoConnectClient(New SpicyHashService(), New TodoConnectClient.Config(New Uri(BaseUrl)) With {.ProxySettings = New ProxySettings})

    ''' <summary>
    ''' The mode is reset here and again in Dispose, so that maintenance, a delay or a bad time
    ''' token set by one test never carries over into the next one.
    ''' </summary>
    Public Sub New()
        SetMode("{}")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        SetMode("{}")
    End Sub

    ''' <summary>The stand-in's test-only switch: status, comVer, delayMs, badToken.</summary>
    Private Shared Sub SetMode(json As String)
        ' The POST is blocked on with Result because the constructor and Dispose cannot await.
        ' EnsureSuccessStatusCode turns a refused switch into an exception, so a test fails
        ' instead of running against the wrong mode.
        Using c As New HttpClient()
            c.PostAsync(BaseUrl & "_test/mode", New StringContent(json, Encoding.UTF8, "application/json")).Result.EnsureSuccessStatusCode()
        End Using
    End Sub

    Private Async Function ConnectivityError(timeout As Integer) As Task(Of Integer)
        ' CheckConnectivity has to throw ClientException, and only its numeric ErrorCode is handed
        ' back, so callers compare it against the ErrorCodes value cast to Integer.
        Dim ex = Await Assert.ThrowsAsync(Of TodoConnectClient.ClientException)(Function() _Client.CheckConnectivity(timeout, False))
        Return ex.ErrorCode
    End Function

    Private Async Function LoginAsync() As Task(Of (UserID As String, Token As String, Login As LoginRequest.Response))
        Dim hs = Await _Client.Handshake(Email)
        Dim token = New SpicyHashService().GetHash(New Net.NetworkCredential("", Password).SecurePassword, New Guid(hs.UserSalt))
        Return (hs.UserID, token, Await _Client.Login(hs.UserID, token))
    End Function

    <Fact>
    Public Async Function StatusOkReturnsRoundTrip() As Task
        ' When the check succeeds it returns a number that is zero or greater.
        Assert.True(Await _Client.CheckConnectivity(10, False) >= 0)
    End Function

    <Fact>
    Public Async Function StatusMaintenanceAndOtherVersionAreRefused() As Task
        SetMode("{""status"":""MAINTENANCE""}")
        Assert.Equal(CInt(TodoConnectClient.ClientException.ErrorCodes.UnderMaintenance), Await ConnectivityError(10))
        SetMode("{""comVer"":""2.0.0.0""}")
        Assert.Equal(CInt(TodoConnectClient.ClientException.ErrorCodes.IncompatibleVersion), Await ConnectivityError(10))
    End Function

    <Fact>
    Public Async Function SlowServiceGivesTimeoutCode() As Task
        SetMode("{""delayMs"":3000}")
        ' The server waits 3000 ms before it answers, and the check is given a timeout of 1
        ' instead of the 10 used elsewhere, so it has to end with the Timeout code.
        Assert.Equal(CInt(TodoConnectClient.ClientException.ErrorCodes.Timeout), Await ConnectivityError(1))
    End Function

    <Fact>
    Public Async Function HandshakeKnowsOnlyKnownUsers() As Task
        Dim known = Await _Client.Handshake(Email)
        Assert.Equal(HandshakeRequest.Response.LoginAttemptResults.AwaitingPassword, known.LoginAttemptResult)
        ' A known user gets a salt that is not Guid.Empty, and LoginAsync hashes the password with
        ' that salt.
        Assert.NotEqual(Guid.Empty, New Guid(known.UserSalt))
        Dim unknown = Await _Client.Handshake("nobody@example.test")
        Assert.Equal(HandshakeRequest.Response.LoginAttemptResults.UserNotFound, unknown.LoginAttemptResult)
        ' A user whose projects have no access point.
        Dim withoutAccess = Await _Client.Handshake("otto@example.test")
        ' A user who exists but has no access point is told apart from an unknown user: the result
        ' is UserNotAuthorized, not UserNotFound.
        Assert.Equal(HandshakeRequest.Response.LoginAttemptResults.UserNotAuthorized, withoutAccess.LoginAttemptResult)
    End Function

    <Fact>
    Public Async Function LoginChecksThePassword() As Task
        Dim ok = (Await LoginAsync()).Login
        Assert.Equal(PasswordMatchResults.Correct, ok.AuthorizationResult)
        Assert.Equal(Email, ok.UserInfo.UserEmail)
        Assert.Equal("P-1001", ok.AccessInfo.Single().Project.OrderNumber)
        Dim hs = Await _Client.Handshake(Email)
        ' The wrong password is hashed with the user's real salt, so only the password differs
        ' from the good login, and the answer then carries no UserInfo.
        Dim wrong = Await _Client.Login(hs.UserID, New SpicyHashService().GetHash(New Net.NetworkCredential("", "falsch").SecurePassword, New Guid(hs.UserSalt)))
        Assert.Equal(PasswordMatchResults.Wrong, wrong.AuthorizationResult)
        Assert.Null(wrong.UserInfo)
    End Function

    <Fact>
    Public Async Function ProjectInfoAndAuthorizeGiveKeychain() As Task
        Dim l = Await LoginAsync()
        Dim info = Await _Client.GetProjectInfo("P-1001", "desktop")
        ' Authorize takes the password token from the login and the access point and collection
        ' from GetProjectInfo; each call gets a fresh session ID.
        Dim auth = Await _Client.Authorize(l.UserID, l.Token, info.AccessPoint.ObjectID, info.Project.DataCollectionName, Guid.NewGuid.ToString)
        Assert.Equal(AuthorizationResults.UserIsAuthorized, auth.AuthorizationResult)
        Assert.True(auth.KeyChain.ServiceToken.IsStillValid AndAlso auth.KeyChain.ServiceToken.Token <> "")
        Assert.True(auth.KeyChain.DataToken.IsStillValid AndAlso auth.KeyChain.DataToken.Token <> "")
        ' The service token and the data token have to be two different strings.
        Assert.NotEqual(auth.KeyChain.ServiceToken.Token, auth.KeyChain.DataToken.Token)
    End Function

    <Fact>
    Public Async Function ServerErrorBecomesServerException() As Task
        ' An unknown access point name makes the server report an error, which reaches the caller
        ' as ServerException with the name in its message.
        Dim ex = Await Assert.ThrowsAsync(Of TodoConnectClient.ServerException)(Function() _Client.GetProjectInfo("P-1001", "nowhere"))
        Assert.Contains("nowhere", ex.Message)
    End Function

    <Fact>
    Public Async Function TokenRenewerKeepsValidAndRenewsExpiredTokens() As Task
        Dim l = Await LoginAsync()
        Dim info = Await _Client.GetProjectInfo("P-1001", "desktop")
        Await _Client.Authorize(l.UserID, l.Token, info.AccessPoint.ObjectID, info.Project.DataCollectionName, Guid.NewGuid.ToString)
        Dim renewer As New TokenRenewer(_Client)
        ' The service token is built with a one-hour lifetime and the data token with no lifetime
        ' at all, so the renewer is expected to keep the first and fetch the second anew.
        renewer.Initialize(l.UserID, New ServiceKeychain With {
            .ServiceToken = New PermissionToken(l.UserID, "cached-service", TimeSpan.FromHours(1)),
            .DataToken = New PermissionToken With {.Token = "expired-data", .UserID = l.UserID}}, l.Token, info.Project.DataCollectionName)
        ' The still-valid service token comes back exactly as it was cached.
        Assert.Equal("cached-service", Await renewer.RenewServiceToken())
        Dim renewed = Await renewer.RenewDataToken()
        Assert.NotEqual("expired-data", renewed)
        Assert.False(String.IsNullOrEmpty(renewed))
    End Function

    <Fact>
    Public Async Function ResponseWithWrongTimeTokenIsRefused() As Task
        ' In this mode the server's answer carries a wrong time token, and GetTime must reject
        ' that answer.
        SetMode("{""badToken"":true}")
        Await Assert.ThrowsAsync(Of WebServiceException)(Function() _Client.GetTime())
    End Function

    <Fact>
    Public Async Function BreachedPasswordIsFound() As Task
        ' This variable points the breached-password range lookup at the test service. It is set
        ' for the whole process and is not reset afterwards.
        Environment.SetEnvironmentVariable("TODO_PWNED_PASSWORDS_RANGE_URI", BaseUrl & "pwned/range/")
        Assert.True(Await PwnedPasswords.IsPasswordPwned(New Net.NetworkCredential("", "password").SecurePassword, Nothing))
        Assert.False(Await PwnedPasswords.IsPasswordPwned(New Net.NetworkCredential("", Password).SecurePassword, Nothing))
    End Function

End Class
