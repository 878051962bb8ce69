''' <summary>
''' Get the service version and status
''' </summary>
Public Class ServiceStatusRequest
    Inherits WebServiceRequestBase(Of ServiceStatusRequest.Response)


    Public Class Response
        Inherits WebServiceResponseBase

        ''' <summary>
        ''' Sealed at construction.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub

        ''' <summary>
        ''' Asserts the request token. It does not seal.
        ''' </summary>
        Public Sub New(request As WebServiceRequestBase)
            MyBase.New(request)
        End Sub

        ''' <summary>
        ''' With no explicit MyBase call, the parameterless base constructor runs first and
        ''' seals before these values are assigned.
        ''' </summary>
        Public Sub New(serviceVersion As String, serviceStatus As String)
            Me.ServiceVersion = serviceVersion
            Me.ServiceStatus = serviceStatus
        End Sub

        ''' <summary>
        ''' The current version of the security library.
        ''' </summary>
        Public Property ServiceVersion As String

        ''' <summary>
        ''' Net state of the system
        ''' </summary>
        ''' <remarks>At a minimum, the service will respond with a valid status when it is live.</remarks>
        Public Property ServiceStatus As String


    End Class

    Public Overrides ReadOnly Property ApiTargetPath As String
        Get
            Return "info/servicestatus"
        End Get
    End Property


End Class
