' Supplies a DocumentClient authorized by a resource token that a caller-supplied delegate
' reissues on every client request. Each _GetClientAsync call asks the delegate for a token first.
' A non-empty token that differs from the stored one replaces it, and replacing it disposes the
' cached client so the next one is built with the new token. The client is created lazily and
' reused until Disconnect or a token change clears it.
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Logging.Extensions
Imports Microsoft.Azure.Documents.Client
Imports Microsoft.Azure.Documents

''' <summary>A Connector which allows to determine the Authentication Token</summary>
Public Class CosmosDBClient : Inherits CosmosDBFactoryBase

#Region "Fields"

  Private _AuthToken As String = ""
  Private _ReissueToken As ReIssueTokenDelegate
  Private _AuthorizedInstance As DocumentClient
  Private _ConnectionCounter As Integer = 0

  Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger)

#End Region

#Region "Properties"

  ''' <summary>Sets the "PrimaryKey"</summary>
  ''' <value>The value from "resource" ==> "User" ==> "PrimaryKey" from the REST API</value>
  Public Property AuthToken As String
    Get
      Return _AuthToken
    End Get
    Set(value As String)
      ' Disconnecting first keeps a client built with the old token from being handed out after
      ' the token changes.
      Me.Disconnect()
      _AuthToken = value
    End Set
  End Property

#End Region

#Region "Constructors"

  Sub New(endpoint As String, reissueToken As ReIssueTokenDelegate)

    MyBase.New(endpoint)

    _ReissueToken = reissueToken

  End Sub

#End Region

#Region "Overrides"

  Protected Overrides Sub _Disconnect()

    If _AuthorizedInstance IsNot Nothing Then
      _AuthorizedInstance.Dispose()
      _AuthorizedInstance = Nothing
    End If

  End Sub

  Private Async Function RenewToken() As Task(Of String)


    Dim newToken As String = Await _ReissueToken.Invoke

    Return newToken

  End Function

  Protected Overrides Async Function _GetClientAsync() As Task(Of DocumentClient)

    Dim newToken As String = Await RenewToken()

    ' An empty reissued token keeps the current one, and an identical token is ignored so the
    ' cached client survives.
    If newToken = "" Then
      'kein neuer token, der verwendet wird
    ElseIf newToken <> Me.AuthToken Then
      'neuer, anderer token
      Me.AuthToken = newToken
    End If

    ' Reached when no token was ever set and the delegate also returned an empty string.
    If Me.AuthToken = "" Then
      Throw New CosmosDBFactoryException("No Token provided")
    End If

    If _AuthorizedInstance Is Nothing Then

      Try
        ' Counts each client construction and feeds only the log message.
        _ConnectionCounter += 1
        log.Info("Establishing Connection #{0} to DocumentDB Client {1}", Function() New Object() {_ConnectionCounter, _Endpoint})

        ' Without a custom handler the SDK uses its default HTTP pipeline; otherwise every request
        ' of this client goes through the given handler.
        If HttpHandler Is Nothing Then
          log.Info("Using Default HttpHandler")
          _AuthorizedInstance = New DocumentClient(New Uri(_Endpoint), Me.AuthToken, Me.ConnectionPolicy, Nothing)
        Else
          log.Info("Using Custom HttpHandler")
          _AuthorizedInstance = New DocumentClient(New Uri(_Endpoint), Me.AuthToken, Me.HttpHandler, Me.ConnectionPolicy, Nothing)
        End If

      Catch ex As Exception
        Throw New CosmosDBFactoryException("Client Connection Failed", ex)
      End Try

    End If
    Return _AuthorizedInstance

  End Function

#End Region


#Region "Sub Classes"

  Public Delegate Function ReIssueTokenDelegate() As Task(Of String)
#End Region

End Class
