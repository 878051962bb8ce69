' Declares a source of network credentials for SharePoint requests.
Namespace SharePoint
Public Interface ISharepointAuthenticator
  Function GetCredentials() As Net.ICredentials
End Interface
End Namespace
