''' <summary>
''' Resubmits authorizations to the backend server.
''' </summary>
Public Class ReauthorizationRequest
    Inherits AuthorizationRequest

    Public Overrides ReadOnly Property ApiTargetPath As String = "login/reauthorize"

    ''' <summary>
    ''' Copies all seven public fields of the given request but not its Token or TokenSeed; the
    ''' implicit base constructor gives this copy its own fresh time token.
    ''' </summary>
    Public Sub New(authRequest As AuthorizationRequest)
        With authRequest
            AccessPointID = .AccessPointID
            UserID = .UserID
            ProjectID = .ProjectID
            ClientID = .ClientID
            SessionID = .SessionID
            CollectionName = .CollectionName
            LoginToken = .LoginToken
        End With


    End Sub

End Class
