' Declares an asynchronous authentication contract that maps authentication info to a response.
Namespace Authentication
Public Interface IAuthenticator
  Function AuthenticateAsync(authInfo As AuthenticationInfo) As Task(Of AuthenticationResponse)
End Interface
End Namespace
