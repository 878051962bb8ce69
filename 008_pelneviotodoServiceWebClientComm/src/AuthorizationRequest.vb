Imports pelnevio.Common.Utilities

''' <summary>
''' Requests a Security Permissions change.
''' </summary>
Public Class AuthorizationRequest
    Inherits WebServiceRequestBase(Of AuthorizationRequest.Response)

    Public UserID As String
    Public ProjectID As String
    ''' <summary>
    ''' The AccessPoint to be selected
    ''' </summary>
    Public AccessPointID As String
    ''' <summary>
    ''' The UserDevice for the AccessPoint.
    ''' </summary>
    Public ClientID As String
    ''' <summary>
    ''' The name of the datatable whose collections have a matching SessionID
    ''' </summary>
    Public CollectionName As String
    Public SessionID As String
    Public LoginToken As String

    ''' <summary>
    ''' ReauthorizationRequest copies each of these fields by hand, so a field added here must
    ''' also be copied there.
    ''' </summary>
    Public Overrides ReadOnly Property ApiTargetPath As String = "login/authorize"

    Public Class Response
        Inherits WebServiceResponseBase

        ''' <summary>
        ''' Seals at once, so ResponseSentTime and the token reflect construction time.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub

        ''' <summary>
        ''' Asserts the request token, throwing WebServiceException on mismatch. It does not
        ''' seal.
        ''' </summary>
        Public Sub New(request As WebServiceRequestBase)
            MyBase.New(request)
        End Sub

        ''' <summary>
        ''' Result of authorization request
        ''' </summary>
        Public Property AuthorizationResult As AuthorizationResults

        Public Property KeyChain As pelnevio.todoService.DBAccess.ServiceKeychain

        ''' <summary>
        ''' Non-auth data set the server would like the client to use.
        ''' </summary>
        Public Property NewSalt As Guid

    End Class

End Class
