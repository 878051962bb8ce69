''' <summary>
''' Makes an application handshake with the backend service.
''' </summary>
Public Class HandshakeRequest
    Inherits WebServiceRequestBase(Of HandshakeRequest.Response)

    Public Overrides ReadOnly Property ApiTargetPath As String = "login/handshake"

    ''' <summary>
    ''' The user name for the account.
    ''' </summary>
    Public Property [Email] As String

    Public Class Response
        Inherits WebServiceResponseBase

        ''' <summary>
        ''' This is the only constructor, and it does not seal, so Token stays Nothing until
        ''' Seal is called.
        ''' </summary>
        Public Sub New(request As WebServiceRequestBase)
            MyBase.New(request)
        End Sub

        ''' <summary>
        ''' Possible results of the application handshake.
        ''' </summary>
        Public Enum LoginAttemptResults
            ''' <summary>
            ''' 0 is the enum default, so a response whose result is never assigned reports
            ''' UserNotFound.
            ''' </summary>
            UserNotFound = 0
            UserNotAuthorized = 1
            AwaitingPassword = 2
        End Enum
        ''' <summary>
        ''' Result of the application handshake.
        ''' </summary>
        Public Property LoginAttemptResult As LoginAttemptResults
        ''' <summary>
        ''' Private hash token to be used as an encryption key.
        ''' </summary>
        Public Property UserSalt As String
        Public Property UserID As String
    End Class
End Class
