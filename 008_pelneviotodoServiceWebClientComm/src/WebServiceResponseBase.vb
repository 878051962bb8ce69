' Base for every response, using the same time-token scheme as requests. Built from a request, it
' checks that request's token and records arrival time but has no token until Seal is called;
' built parameterless, it seals at once. Seal stamps the UTC send time and derives seed and token
' from it.
Imports NLog

Public MustInherit Class WebServiceResponseBase
    Inherits WebServiceCommunicationBase

    Public Property RequestArrivalTime As DateTime
    Public Property ResponseSentTime As DateTime

    Private Shared ReadOnly log As New pelnevio.Common.Logging.LogService(LogManager.GetCurrentClassLogger())


    ''' <summary>
    ''' The Request object associated with this response.
    ''' </summary>
    Private _Request As WebServiceRequestBase

    Public Sub New(request As WebServiceRequestBase)
        MyBase.New()
        log.Debug("Creating New Response")
        If request IsNot Nothing Then
            request.AssertToken()

            RequestArrivalTime = DateTime.Now
            _Request = request
        End If
    End Sub

    Public Sub New()
        MyBase.New()
        Seal()
    End Sub

    Public Sub Seal()
        ResponseSentTime = DateTime.UtcNow
        ' Integer division keeps whole seconds, e.g. 25,000,000 ticks give seed 2.
        _TokenSeed = ResponseSentTime.Ticks \ TimeSpan.TicksPerSecond
        Token = _GetTimeHash(_TokenSeed)
    End Sub

End Class
