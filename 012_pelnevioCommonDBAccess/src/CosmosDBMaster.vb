Imports pelnevio.Common.Utilities
Imports Microsoft.Azure.Documents
Imports Microsoft.Azure.Documents.Client
''' <summary>Connects to the DocumentDB using an AuthKey</summary>
Public Class CosmosDBMaster : Inherits CosmosDBFactoryBase

#Region "Fields"

  Private _AuthKey As Security.SecureString
  Private _ClientInstance As DocumentClient

#End Region

#Region "Properties"

#End Region

#Region "Constructors"

  ''' <summary>
  ''' Copies the key char by char into a SecureString. A Nothing key fails on Length, and that error
  ''' is wrapped in a SecurityException.
  ''' </summary>
  Sub New(endpoint As String, authKey As String)

    MyBase.New(endpoint)

    Try
      _AuthKey = New Security.SecureString
      For i = 0 To authKey.Length - 1
        _AuthKey.AppendChar(authKey(i))
      Next
    Catch ex As Exception
      Throw New SecurityException("Error while assigning authKey", ex)
    End Try
  End Sub

#End Region

#Region "Methods"

#End Region

#Region "Overrides"

  Protected Overrides Function _GetClient() As DocumentClient
    ' Created on first request and reused until _Disconnect disposes it.
    If _ClientInstance Is Nothing Then
      Try
        ' A handler set by the caller (e.g. for a proxy) carries every request of this client.
        If HttpHandler Is Nothing Then
          _ClientInstance = New DocumentClient(New Uri(_Endpoint), _AuthKey, Me.ConnectionPolicy)
        Else
          ' The SDK takes a handler only together with the key as text.
          _ClientInstance = New DocumentClient(New Uri(_Endpoint), New Net.NetworkCredential("", _AuthKey).Password, Me.HttpHandler, Me.ConnectionPolicy, Nothing)
        End If
      Catch ex As Exception
        Throw New CosmosDBFactoryException("Error while connecting to DocumentClient by AuthKey", ex)
      End Try
    End If
    Return _ClientInstance
  End Function

  ''' <summary>
  ''' Only the client is released; the key stays, so a later request can reconnect.
  ''' </summary>
  Protected Overrides Sub _Disconnect()

    If _ClientInstance IsNot Nothing Then
      _ClientInstance.Dispose()
      _ClientInstance = Nothing
    End If

  End Sub

#End Region

End Class
