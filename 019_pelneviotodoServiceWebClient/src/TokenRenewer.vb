' Hands out the service and data tokens of one user's keychain, returning the cached token while
' it is still valid and otherwise re-authorizing through the client first. Initialize must run
' before either renewal call, because both read the keychain it stores.
Imports pelnevio.todoService.Backend
Imports Newtonsoft.Json
Imports pelnevio.todoService.WebClient.Communication
Imports pelnevio.Common.Logging

Public Class TokenRenewer
    Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger())

    Private _Client As TodoConnectClient
    Public Sub New(client As TodoConnectClient)
        _Client = client
    End Sub

    Private NeedsToBeRenewed As Boolean
    Private _LoginToken As String
    Private _UserID As String
    Private _Keychain As DBAccess.ServiceKeychain
    Private _DataCollectionName As String
    Public Sub Initialize(userID As String, keychain As DBAccess.ServiceKeychain, loginToken As String, dataCollectionName As String)
        _LoginToken = loginToken
        _UserID = userID
        _Keychain = keychain
        _DataCollectionName = dataCollectionName
        log.Debug("TokenRenewer ready", Nothing)
    End Sub

    Public Async Function RenewServiceToken() As Task(Of String)
        If _Keychain.ServiceToken.IsStillValid Then
            Return _Keychain.ServiceToken.Token
        End If

        Await RenewKeyChain()
        Return _Keychain.ServiceToken.Token

    End Function

    Public Async Function RenewDataToken() As Task(Of String)
        If _Keychain.DataToken.IsStillValid Then
            Return _Keychain.DataToken.Token
        End If

        ' An expired data token triggers a full keychain renewal, so the service token is replaced
        ' at the same time.
        Await RenewKeyChain()
        Return _Keychain.DataToken.Token

    End Function

    Private Async Function RenewKeyChain() As Task
        log.Debug("Renewing Token for {0} {1}", Function() {_UserID, _DataCollectionName})
        Dim ret = Await _Client.ReAuthorize(_UserID, _LoginToken, _DataCollectionName)
        ' The returned keychain replaces the stored one wholesale, while the login token and user
        ' data kept from Initialize are reused on every renewal.
        _Keychain = ret.KeyChain
    End Function
End Class
