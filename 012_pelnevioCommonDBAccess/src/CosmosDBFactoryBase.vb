' Base for connectors that serve DocumentClient instances. ServeClientAsync passes the subclass's
' _GetClientAsync with a count of 4 to a request handler created per instance in the constructor.
' The default _GetClientAsync runs the synchronous _GetClient on a task, and the default
' _GetClient throws, so a subclass must override one of them. The connection policy is built
' lazily from the shared ConnectionSetting unless one was given to the constructor. Disconnect
' forwards to the subclass's _Disconnect.
Imports pelnevio.Common.Utilities
Imports Microsoft.Azure.Documents
Imports System.Net
Imports System.Net.Http
Imports Microsoft.Azure.Documents.Client

Imports pelnevio.Common.Logging
Imports pelnevio.Common.Logging.Extensions
Imports System.Xml.Serialization
Imports System.ComponentModel

Public MustInherit Class CosmosDBFactoryBase : Implements ICosmosDBConnector

#Region "Fields"
    Protected _Endpoint As String
    Private _HttpHandler As HttpMessageHandler

    Private _ConnectionPolicy As ConnectionPolicy
    Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger)

    Private _Handler As RequestHandlerBase(Of DocumentClient, CosmosDBFactoryException)

    ''' <summary>
    ''' Shared by every factory; a change affects only policies built afterwards, because each
    ''' instance caches its policy on first use.
    ''' </summary>
    Public Shared ConnectionSetting As New ConnectionSettings

#End Region

#Region "Properties"

    Public Sub Disconnect() Implements ICosmosDBConnector.Disconnect

        _Disconnect()

    End Sub

    Protected MustOverride Sub _Disconnect()

    Public Property HttpHandler As HttpMessageHandler
        Get
            Return _HttpHandler
        End Get
        Set(value As HttpMessageHandler)
            _HttpHandler = value
        End Set
    End Property

    Protected ReadOnly Property ConnectionPolicy As ConnectionPolicy
        Get

            ' A policy passed to the constructor is already set here, so ConnectionSetting is then
            ' ignored for that instance.
            If _ConnectionPolicy Is Nothing Then


                _ConnectionPolicy = New ConnectionPolicy() With {
          .EnableEndpointDiscovery = ConnectionSetting.EnableEndpointDiscovery
        }

                If ConnectionSetting.UseGateway = True Then
                    log.Info("Using Gateway Connection")
                    _ConnectionPolicy.ConnectionMode = ConnectionMode.Gateway
                Else
                    log.Info("Using Direct Connection")
                    _ConnectionPolicy.ConnectionMode = ConnectionMode.Direct
                End If

                ' The SDK retries throttled requests within these limits, by default 30 attempts
                ' and a maximum wait of 10 seconds.
                _ConnectionPolicy.RetryOptions.MaxRetryAttemptsOnThrottledRequests = ConnectionSetting.MaxRetryAttemptsOnThrottledRequests
                _ConnectionPolicy.RetryOptions.MaxRetryWaitTimeInSeconds = ConnectionSetting.MaxRetryWaitTimeInSeconds

            End If

            Return _ConnectionPolicy
        End Get
    End Property

    ''' <summary>Returns the Connection to DocumentDB</summary>
    ''' <value>The "endpoint" inside "AcountSettings" of "Resource.vb"</value>
    Public ReadOnly Property Endpoint As Uri Implements ICosmosDBConnector.Endpoint
        Get
            ' The stored string is parsed on each access, so an invalid endpoint throws here
            ' rather than in the constructor.
            Return New Uri(_Endpoint)
        End Get
    End Property


#End Region

#Region "Constructors"

    Sub New(endpoint As String)

        _Endpoint = endpoint
        _Handler = New RequestHandlerBase(Of DocumentClient, CosmosDBFactoryException)("Connection Failed Repeatedly")

    End Sub

    Sub New(endpoint As String, connectionPolicy As ConnectionPolicy)

        Me.New(endpoint)

        _ConnectionPolicy = connectionPolicy

    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Throws unless overridden; a subclass overrides either this or _GetClientAsync.
    ''' </summary>
    Protected Overridable Function _GetClient() As DocumentClient
        Throw New NotImplementedException("_GetClient was not implemented")
    End Function

    Protected Overridable Function _GetClientAsync() As Task(Of DocumentClient)
        ' Wraps the synchronous factory in a task so both override styles work through
        ' ServeClientAsync.
        Return Task.Factory.StartNew(Function() As DocumentClient
                                       Return Me._GetClient
                                     End Function)
    End Function

    Public Async Function ServeClientAsync() As Task(Of DocumentClient) Implements ICosmosDBConnector.ServeClientAsync
        Return Await _Handler.TryThisAsync(AddressOf _GetClientAsync, 4)
    End Function

#End Region

#Region "Sub Classes"

''' <summary>
''' The XmlAttribute markers let these settings serialize as XML attributes; DisplayName,
''' Description and Category label them in a property grid, where EnableEndpointDiscovery is hidden.
''' </summary>
Public Class ConnectionSettings

  <XmlAttribute>
  <DisplayName("Gateway verwenden")>
  <Category("Verbindung")>
  Public Property UseGateway As Boolean = True

  <XmlAttribute>
  <Browsable(False)>
  Public Property EnableEndpointDiscovery As Boolean = False

  <XmlAttribute>
  <DisplayName("Wiederholungsversuche")>
  <Description("Maximale Wiederholungsversuche bei gedrosselten Anfragen")>
  <Category("Durchsatz")>
  Public Property MaxRetryAttemptsOnThrottledRequests As Integer = 30

  <XmlAttribute>
  <DisplayName("Wartezeit")>
  <Description("Maximale Wartezeit (in Sek.) bei gedrosselten Anfragen")>
  <Category("Durchsatz")>
  Public Property MaxRetryWaitTimeInSeconds As Integer = 10

End Class

''' <summary>
''' Raised when serving a client fails; the overload taking only an inner exception supplies a fixed
''' message.
''' </summary>
Public Class CosmosDBFactoryException : Inherits Utilities.FrameworkException


    Public Sub New(innerException As Exception)
        MyBase.New("Error while serving CosmosDB Connection", innerException)
    End Sub
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
    Public Sub New(message As String, innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

End Class
#End Region

End Class
