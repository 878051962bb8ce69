Imports pelnevio.Common.Utilities

''' <summary>
''' Logs in a client to the web service
''' </summary>
Public Class LoginRequest
    Inherits WebServiceRequestBase(Of LoginRequest.Response)

    ''' <summary>
    ''' User Name of the client
    ''' </summary>
    Public UserID As String
    ''' <summary>
    ''' The client-side token whose hash is matched on the server.
    ''' </summary>
    Public LoginToken As String

    ''' <summary>
    ''' login/login endpoint receives ReLogin in a LoginRequest and then it decides to re-authorize or to login
    ''' </summary>
    Public ReLogin As Boolean = False


    ''' <summary>
    ''' ReLogin defaults to False, so a plain login is sent unless the caller sets it.
    ''' </summary>
    Public Overrides ReadOnly Property ApiTargetPath As String = "login/login"

    ''' <summary>
    ''' UserInfo and AccessInfo stay Nothing until assigned.
    ''' </summary>
    Public Class Response
        Inherits WebServiceResponseBase

        ''' <summary>
        ''' Result of Password Matching
        ''' </summary>
        Public Property AuthorizationResult As PasswordMatchResults


        ''' <summary>
        ''' The UserInfo Record for the user.
        ''' </summary>
        ''' <remarks>This is populated if and only if the server-side Password Matching succeeded.</remarks>
        Public Property UserInfo As FrameworkUser

        ''' <summary>
        ''' List of DataStores that are registered for this client.
        ''' </summary>
        Public Property AccessInfo As List(Of AccessInfo)


        ''' <summary>
        ''' Seals immediately, stamping ResponseSentTime and the token at construction. Call
        ''' Seal again to restamp them at send time.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        ''' <summary>
        ''' Asserts the request token and throws WebServiceException on mismatch. It does not
        ''' seal.
        ''' </summary>
        Public Sub New(request As WebServiceRequestBase)
            MyBase.New(request)
        End Sub

    End Class

End Class
