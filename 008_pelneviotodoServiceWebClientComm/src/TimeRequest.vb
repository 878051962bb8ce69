''' <summary>
''' Retrieves the time zone for the service.
''' </summary>
Public Class TimeRequest
    Inherits WebServiceRequestBase(Of TimeRequest.Response)

    ''' <summary>
    ''' Endpoint path without Method Calls
    ''' </summary>
    Public Overrides ReadOnly Property ApiTargetPath As String
        Get
            Return "info/time"
        End Get
    End Property

    ''' <summary>
    ''' Evaluated at construction on the client machine. StandardName is reported even while
    ''' daylight saving time is in effect.
    ''' </summary>
    Public Property ClientTimeZone As String = TimeZone.CurrentTimeZone.StandardName

    Public Class Response
        Inherits WebServiceResponseBase

        ''' <summary>
        ''' Defaults to the zone of whichever machine constructs the response.
        ''' </summary>
        Public Property ServerTimeZone As String = TimeZone.CurrentTimeZone.StandardName

        Public Sub New(request As WebServiceRequestBase)
            MyBase.New(request)
        End Sub

    End Class

End Class
