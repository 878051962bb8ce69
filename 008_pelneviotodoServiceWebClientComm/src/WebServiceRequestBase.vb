Imports NLog
Imports pelnevio.Common.Utilities

''' <summary>
''' Non-generic base, so a response can hold any request whatever its response type.
''' </summary>
Public MustInherit Class WebServiceRequestBase
    Inherits WebServiceCommunicationBase


    Public Overridable ReadOnly Property ApiTargetPath As String = ""

    Public Sub New()
        MyBase.New()
        ' A tick is 100 ns, so integer division by 10,000,000 gives whole seconds and drops
        ' the fraction: 636000000005000000 ticks gives 63600000000.
        _TokenSeed = DateTime.UtcNow.Ticks \ TimeSpan.TicksPerSecond
        ' The token depends only on the seed and the shared salt, not on any request field,
        ' and is computed once here.
        Token = _GetTimeHash(_TokenSeed)
    End Sub

End Class


Public MustInherit Class WebServiceRequestBase(Of TResponse As WebServiceResponseBase)
    Inherits WebServiceRequestBase

    Protected Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' TResponse needs a public constructor taking a WebServiceRequestBase, or Activator throws
    ''' MissingMethodException. A token mismatch inside that constructor arrives wrapped in
    ''' TargetInvocationException.
    ''' </summary>
    Public Function MakeResponse() As TResponse
        Return Activator.CreateInstance(GetType(TResponse), Me)
    End Function

End Class

Public Class WebServiceCommunicationBase
    Protected _TokenSeed As Long '-- the number of seconds since midnight on Jan 1, 0001, UTC.
    Private _Token As String
    Private _SerializationOptions As SerializationOptions

    Private Shared ReadOnly _VERSION As New Version(1, 0, 0, 0)
    Public Shared ReadOnly Property Version() As Version
        Get
            Return _VERSION
        End Get
    End Property

    ''' <summary>
    ''' the prime Logger for the class.
    ''' </summary>
    Private Shared ReadOnly log As New pelnevio.Common.Logging.LogService(LogManager.GetCurrentClassLogger())
    ''' <summary>
    ''' One shared instance: changing its PropertyCase affects every message without its own
    ''' options.
    ''' </summary>
    Protected Shared DefaultSerializationOptions As New SerializationOptions()
    ''' <summary>
    ''' The published Public Source Hash to be used in all security token calculations.
    ''' </summary>
    Private Shared _Salt As Guid = New Guid("{BFF4557C-3A53-4F94-9986-4D4C9091AE86}")

    ''' <summary>
    ''' The number of seconds since midnight on January 1 0001 UTC (Zulu Time).
    ''' </summary>
    Public Property [TokenSeed] As String
        Get
            Return _TokenSeed.ToString()
        End Get
        Set(value As String)
            Try
                log.Trace("Trying to set _TokenSeed to: {0}", Function() New Object() {value})
                _TokenSeed = Long.Parse(value)
            Catch exc As Exception
                log.Error(exc, "Could not parse TokenSeed")
                ' Bad input is logged, not thrown, and AssertToken then checks the token
                ' against seed 0.
                _TokenSeed = 0
            End Try
        End Set
    End Property
    Public Property [Token] As String
        Get
            Return _Token
        End Get
        Set(value As String)
            _Token = value
        End Set
    End Property

    ''' <summary>
    ''' A hash of the specified time, combined with the public Salt to hide the time.
    ''' </summary>
    Protected Shared Function _GetTimeHash(seconds As Long) As String
        Dim returnValue = Helpers.TimeToken(seconds, _Salt)
        log.Trace("Calculated Token: {0}+{1} => {2}", Function() New Object() {seconds, _Salt, returnValue})
        Return returnValue
    End Function

    ''' <summary>
    ''' Asserts the Token, throwing WebServiceException on failure.
    ''' </summary>
    Public Sub AssertToken()
        ' Recomputes from the carried seed, so TokenSeed must be set before this is called.
        Dim testToken = _GetTimeHash(_TokenSeed)
        If testToken <> Token Then
            log.Error(New FormatException(), "The Token could not be confirmed. {0} -> {1} != {2}", Function() New Object() {_TokenSeed, Token, testToken})
            Throw New WebServiceException("Wrong Token")
        End If
    End Sub

    Public Property SerializationOptions As SerializationOptions
        Get
            If _SerializationOptions Is Nothing Then Return DefaultSerializationOptions Else Return _SerializationOptions
        End Get
        Set(value As SerializationOptions)
            _SerializationOptions = value
        End Set
    End Property
End Class

Public Class SerializationOptions
    Public Enum PropertyCases
        CapitalCamelCase = 1
        LowerCamelCase = 2
    End Enum
    Public PropertyCase As PropertyCases = PropertyCases.CapitalCamelCase
End Class
