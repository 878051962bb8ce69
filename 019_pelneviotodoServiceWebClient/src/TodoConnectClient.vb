' Client for a JSON web service that checks whether the service is reachable and
' version-compatible, then sends typed requests and returns their checked responses. Each public
' request method builds a request object and hands it to PostRequest. PostRequest opens a fresh
' MyHttpClient from the shared Config, posts JSON, and collects the status code, the deserialized
' response or the server's error details in a ResponseWrapper. It then turns any failure into a
' ServerException. CheckConnectivity runs apart from that path: it sends a plain GET and maps
' transport failures to ClientException codes. Authorize stores its request for ReAuthorize, so it
' must be called first on the same instance.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports pelnevio.todoService.WebClient.Communication
Imports System.Net
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.Logging

Public Class TodoConnectClient


	Const OperationalTimeout As Integer = 60

	'hier is ein patter eingezogen, das in diesem code noch stark verwenet wird: wir wrappen die ergebnisse einer
	'webservice-anfrage, um an die statuscodes aus dem http zu kommen.

	Private ReadOnly _EncrypterService As IHashService
	Private _Config As Config
	''' <summary>
	''' Set by each Authorize call before posting, even if that post then fails; ReAuthorize builds
	''' its request only from this field.
	''' </summary>
	Private _AuthRequest As AuthorizationRequest
	Private Shared ReadOnly log As LogService = New LogService(NLog.LogManager.GetCurrentClassLogger)

	''' <summary>
	''' Config is kept by reference, so changes made later through Configuration, such as
	''' ProxySettings, apply to every client created afterwards.
	''' </summary>
	Sub New(encrypterService As IHashService, conf As Config)
		_Config = conf
		_EncrypterService = encrypterService
	End Sub

	''' <summary>
	''' Clearing first leaves exactly one Accept entry, for JSON, which is the media type
	''' PostRequest parses.
	''' </summary>
	Private Sub PrepareHeaders(client As HttpClient)
		With client
			.DefaultRequestHeaders.Accept.Clear()
			.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
		End With
	End Sub

	Public ReadOnly Property Configuration As Config
		Get
			Return _Config
		End Get
	End Property

	''' <summary>
	''' ProxySettings must be assigned before any request, because MyHttpClient builds its handler
	''' from it.
	''' </summary>
	Public Class Config

		Friend _BaseUri As Uri

		Public Property ProxySettings As ProxySettings

		Public Sub New(baseUri As Uri)
			_BaseUri = baseUri
		End Sub
	End Class


	Public Class MyHttpClient
		Inherits HttpClient

		Private _Handler As System.Net.Http.HttpClientHandler

		''' <summary>
		''' Thirty seconds is the default that PostRequest gets; CheckConnectivity passes its own
		''' timeout.
		''' </summary>
		Public Sub New(conf As Config)
			Me.New(conf, 30)
		End Sub

		Public Sub New(conf As Config, timeout As Integer)
			MyBase.New(conf.ProxySettings.GetHandler(ProxySettings.ProxyUses.Web))
			' Relative paths in later calls resolve against this address by Uri rules: a base path
			' ending in a slash keeps its last segment, while one without the slash loses that
			' segment.
			Me.BaseAddress = conf._BaseUri
			Me.Timeout = TimeSpan.FromSeconds(timeout)
		End Sub

		Protected Overrides Sub Dispose(disposing As Boolean)
			MyBase.Dispose(disposing)

			If _Handler IsNot Nothing Then _Handler.Dispose()

		End Sub

	End Class


	''' <summary>
	''' Result of GetServiceStatus, where normally exactly one field is set, because failures are
	''' captured here instead of being thrown.
	''' </summary>
	Public Class ServiceStatus
		Public Response As ServiceStatusRequest.Response
		Public ThrownException As Exception
	End Class

	''' <summary>
	''' StatusCode is set whenever an answer arrives; Response or ServerException is filled only for
	''' JSON bodies, depending on whether the status signals success.
	''' </summary>
	Private Class ResponseWrapper(Of TResponse As WebServiceResponseBase)
		Public StatusCode As HttpStatusCode
		Public ServerException As ErrorResponse.ExceptionInfo
		Public Response As TResponse
	End Class

	Public Class ClientException
		Inherits Common.Utilities.FrameworkException

		''' <summary>
		''' Codes attached through ErrorCode by CheckConnectivity; its catch-all branch and the
		''' constructors here set none.
		''' </summary>
		Public Enum ErrorCodes
			General = 0
			UnderMaintenance = 4001
			IncompatibleVersion = 4002
			Timeout = 4003
			WebException = 4004
			HttpRequestException = 4005
		End Enum

		Public Sub New()
			MyBase.New()
		End Sub

		Public Sub New(message As String)
			MyBase.New(message)
		End Sub

		Public Sub New(message As String, innerException As Exception)
			MyBase.New(message, innerException)
		End Sub

	End Class

	Public Class ServerException
		Inherits Common.Utilities.FrameworkException

		Public ServerExceptionInfo As ErrorResponse.ExceptionInfo

		''' <summary>
		''' The server-reported message becomes the exception's own message, so callers see it
		''' without opening ServerExceptionInfo.
		''' </summary>
		Public Sub New(serverExceptionInfo As ErrorResponse.ExceptionInfo)
			MyBase.New(serverExceptionInfo.Message)
			Me.ServerExceptionInfo = serverExceptionInfo
		End Sub
		Public Sub New(message As String)
			MyBase.New(message)
		End Sub
		Public Sub New(message As String, serverExceptionInfo As ErrorResponse.ExceptionInfo)
			MyBase.New(message)
			Me.ServerExceptionInfo = serverExceptionInfo
		End Sub

	End Class


#Region "public methods"

	''' <summary>
	''' Returns the milliseconds the status GET took, and every failure leaves as a ClientException.
	''' The client version goes along as comVer, and the service's answer to it decides the outcome
	''' below.
	''' </summary>
	Public Async Function CheckConnectivity(timeout As Integer, ignoreMaintenance As Boolean) As Task(Of Long)

		Using webSvc As New MyHttpClient(_Config, timeout)
			Dim result As String

			Dim stp As New Stopwatch
			stp.Start()

			Try

				result = Await webSvc.GetStringAsync($"connect/info/status?comVer={WebServiceCommunicationBase.Version.ToString}")

			Catch ex As Exception When TypeOf ex Is TimeoutException OrElse TypeOf ex Is TaskCanceledException
				' HttpClient reports its timeout as a TaskCanceledException; no token cancels here.
				Dim msg = $"Webservice at {webSvc.BaseAddress.ToString} did not respond within {webSvc.Timeout.TotalSeconds} seconds"
				log.Warn(ex, msg)
				Throw New ClientException(msg, ex) With {.ErrorCode = ClientException.ErrorCodes.Timeout}
			Catch ex As HttpRequestException
				Dim msg = $"Http Request threw an Expection at {webSvc.BaseAddress.ToString}"
				log.Warn(ex, msg)
				' Passes the WebException itself on as the inner exception, with code 4004, so
				' callers get the lower-level cause directly.
				If ex.InnerException IsNot Nothing AndAlso TypeOf ex.InnerException Is WebException Then
					Throw New ClientException(msg, ex.InnerException) With {.ErrorCode = ClientException.ErrorCodes.WebException}
				End If
				Throw New ClientException(msg, ex) With {.ErrorCode = ClientException.ErrorCodes.HttpRequestException}
			Catch ex As Exception
				Dim msg = $"Error while trying to reach Webservice at {webSvc.BaseAddress.ToString}"
				log.Warn(ex, msg)
				Throw New ClientException(msg, ex)
			End Try

			stp.Stop()
			log.Info("The Connection to Webservice at {0} was established. The Response was: {1}", Function() New Object() {webSvc.BaseAddress, result})


			' The body is a JSON string, so its quotes are part of the compared text. A
			' MAINTENANCE answer with ignoreMaintenance set falls through and still returns the
			' elapsed time. Any text other than OK becomes the exception message, with code 4002.
			If result = """MAINTENANCE""" Then
				If Not ignoreMaintenance Then
					Throw New ClientException("WebService under Maintenance") With {.ErrorCode = ClientException.ErrorCodes.UnderMaintenance}
				End If
			ElseIf result <> """OK""" Then
				Throw New ClientException(result) With {.ErrorCode = ClientException.ErrorCodes.IncompatibleVersion}
			End If

			Return stp.ElapsedMilliseconds

		End Using

	End Function

	Public Async Function GetServiceStatus() As Task(Of ServiceStatus)

		Dim req As New ServiceStatusRequest
		Dim ret As New ServiceStatus

		Dim wrp As ResponseWrapper(Of ServiceStatusRequest.Response) = Nothing

		' Failures are not rethrown; they land in ThrownException, so callers check that field
		' instead of catching.
		Try
			wrp = Await PostRequest(Of ServiceStatusRequest, ServiceStatusRequest.Response)(req)
			ret.Response = wrp.Response
		Catch ex As Exception
			ret.ThrownException = ex
		End Try
        Return ret

	End Function

	Public Async Function GetProjectInfo(orderID As String, accessPointID as string) As Task(Of ProjectInfoRequest.Response)

        Dim res = Await PostRequest(Of ProjectInfoRequest, ProjectInfoRequest.Response)(New ProjectInfoRequest With {.OrderID = orderID, .AccessPointID = accessPointID})

        Return res.Response

    End Function

	''' <summary>
	''' Generic entry for request types that have no dedicated method, with the same checks and
	''' exceptions as the others.
	''' </summary>
	Public Async Function Post(Of TRequest  As WebServiceRequestBase, TResponse  As WebServiceResponseBase)(Req As TRequest) As Task(Of TResponse)

		Dim res = Await PostRequest(Of TRequest, TResponse)(Req)

		Return res.Response

	End Function

	Public Async Function Handshake(userEmail As String) As Task(Of HandshakeRequest.Response)

		Dim res = Await PostRequest(Of HandshakeRequest, HandshakeRequest.Response)(New HandshakeRequest With {.Email = userEmail})

		Return res.Response

	End Function

	Public Async Function Login(userID As String, hashedPassword As String) As Task(Of LoginRequest.Response)

		' A full login sends the hashed password as LoginToken; the overload below sends only the
		' user ID with ReLogin set.
		Dim res = Await PostRequest(Of LoginRequest, LoginRequest.Response)(New LoginRequest With {.UserID = userID, .LoginToken = hashedPassword})

		Return res.Response

	End Function

	Public Async Function Login(userID As String) As Task(Of LoginRequest.Response)

		Dim res = Await PostRequest(Of LoginRequest, LoginRequest.Response)(New LoginRequest With {.UserID = userID, .ReLogin = True})

		Return res.Response

	End Function

	Public Async Function Authorize(userID As String, loginToken As String, accesPointID As String, collectionName As String, sessionID As String) As Task(Of AuthorizationRequest.Response)

		_AuthRequest = New AuthorizationRequest With {.UserID = userID, .LoginToken = loginToken, .AccessPointID = accesPointID, .CollectionName = collectionName, .SessionID = sessionID}

		Dim res = Await PostRequest(Of AuthorizationRequest, AuthorizationRequest.Response)(_AuthRequest)

		Return res.Response

	End Function

	Public Async Function ReAuthorize(userID As String, loginToken As String, collectionName As String) As Task(Of AuthorizationRequest.Response)

		' Built from the request stored by the last Authorize call, so Authorize has to run first
		' on this instance.
		Dim res = Await PostRequest(Of ReauthorizationRequest, AuthorizationRequest.Response)(New ReauthorizationRequest(_AuthRequest))

		Return res.Response

	End Function

	Public Async Function GetTime() As Task(Of TimeRequest.Response)

		Dim res = Await PostRequest(Of TimeRequest, TimeRequest.Response)(New TimeRequest)

		Return res.Response

	End Function


#End Region

#Region "private implementations"

	Private Async Function PostRequest(Of TRequest  As WebServiceRequestBase, TResponse  As WebServiceResponseBase)(request As TRequest) As Task(Of ResponseWrapper(Of TResponse))

		' A new client for each request, disposed when the Using block ends, so no connection
		' state is shared between calls.
		Using webSvc As New MyHttpClient(_Config)

			PrepareHeaders(webSvc)

			Dim ret As New ResponseWrapper(Of TResponse)

			Dim r As HttpResponseMessage
			Dim c As Headers.HttpContentHeaders

			Try
				' Placeholder order: {2} is the base URI, {0} the target path, {1} the request
				' text.
				log.Info("Sending Webservice PostRequest to {2}{0}: {1}", Function() New Object() {request.ApiTargetPath, request.ToString, _Config._BaseUri})
				r = Await webSvc.PostAsJsonAsync(request.ApiTargetPath, request)
				ret.StatusCode = r.StatusCode
				c = r.Content.Headers
				' A body of any other media type sets neither field, and the check after the Try
				' turns that into a ServerException.
				If c.ContentType IsNot Nothing AndAlso c.ContentType.MediaType = "application/json" Then
					Dim result As String = Await r.Content.ReadAsStringAsync
					If r.IsSuccessStatusCode Then
						' The response carries its own seed and token; a mismatch throws "Wrong Token".
						ret.Response = Newtonsoft.Json.JsonConvert.DeserializeObject(Of TResponse)(result)
						ret.Response.AssertToken()
					Else
						' Any other status carries the server's ErrorResponse.
						ret.ServerException = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ErrorResponse)(result)?.ServerException
					End If
				End If
			Catch ex As Exception
				' Transport and parsing failures are logged and rethrown unchanged; the
				' ServerException checks below run outside the Try and are not logged here.
				log.Warn(ex, $"Webservice PostRequest to {request.ApiTargetPath} failed")
				Throw
			End Try

			If ret.ServerException IsNot Nothing Then Throw New ServerException(ret.ServerException)
			' Also reached by an error status whose JSON has no ServerException. Example: a 502
			' answer with an HTML body gives "Webservice answered 502 (BadGateway) to" followed by
			' the target path and "without a response".
			If ret.Response Is Nothing Then Throw New ServerException($"Webservice answered {CInt(ret.StatusCode)} ({ret.StatusCode}) to {request.ApiTargetPath} without a response")

			Return ret

		End Using

	End Function

#End Region


End Class
