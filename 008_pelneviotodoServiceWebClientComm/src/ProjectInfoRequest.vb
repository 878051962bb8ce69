''' <summary>
''' Requests ProjectInfo (= ProjectHeader + AccessPoint)
''' </summary>
Public Class ProjectInfoRequest
    Inherits WebServiceRequestBase(Of ProjectInfoRequest.Response)

    Public Overrides ReadOnly Property ApiTargetPath As String = "project/info"
    Public Property OrderID As String
    Public Property AccessPointID As String

    Public Class Response
        Inherits WebServiceResponseBase

        Public Property Project As ProjectHeader
        Public Property AccessPoint As ProjectAccessPoint

        ''' <summary>
        ''' MakeResponse builds this through Activator with the request, so this signature must
        ''' stay; the base constructor asserts the request token and throws WebServiceException on
        ''' mismatch.
        ''' </summary>
        Public Sub New(request As WebServiceRequestBase)
            MyBase.New(request)
        End Sub

    End Class

End Class
