' Carries the outcome of database requests and broadcasts it. A DBResponse(Of T) comes from
' MakeResponse, which numbers requests from a counter shared through DBResponseBase. It is then
' filled either by Wrap from a stored procedure response or by setting StatusCode and
' CaughtException directly. DBResponseMessage.Send copies those fields into a message and posts it
' through the messenger passed to Init. Until Init runs, sends are dropped.
Imports System.Net
Imports pelnevio.Common.Logging
Imports GalaSoft.MvvmLight.Messaging
Imports pelnevio.Common.Utilities

Public Class DBResponseMessage : Inherits DBResponseBase
    Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger)
    Shared Sub Init(messenger As IMessenger)
        _Messenger = messenger
    End Sub
    Private Shared _Messenger As IMessenger
    ''' <summary>
    ''' Drops the message when Init has not supplied a messenger, and logs a warning only on the
    ''' first such call.
    ''' </summary>
    Public Shared Sub Send(msg As DBResponseBase)
        If _Messenger IsNot Nothing Then
            _Messenger.Send(New DBResponseMessage(msg))
        Else
            If Not _HaveWarned Then
                log.Warn("No Messenger set for DBResponseMessage", Nothing)
                _HaveWarned = True
            End If
        End If
    End Sub
    Private Shared _HaveWarned As Boolean = False
    ''' <summary>
    ''' Field order matters: setting StatusCode stamps AnswerTime with the current time, so
    ''' AnswerTime is copied afterwards to keep the source's value. Success is not copied; it turns
    ''' false here only when the source has a CaughtException.
    ''' </summary>
    Private Sub New(source As DBResponseBase)
        With source
            Me.StatusCode = .StatusCode
            Me.CaughtException = .CaughtException
            Me.RequestID = .RequestID
            Me.RequestTime = .RequestTime
            Me.AnswerTime = .AnswerTime
        End With

    End Sub
End Class


Public Class BackendException : Inherits FrameworkException
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(message As String, innerException As Exception)
        MyBase.New(message, innerException)
    End Sub
End Class

Public Class DocumentNotFoundException : Inherits BackendException
    Public Sub New(id As String)
        MyBase.New($"Document {id} not found")
    End Sub
End Class

Public Class TaskNotCompletedException : Inherits BackendException
    Public Sub New()
        MyBase.New($"Task did not run to completion")
    End Sub
End Class

Public Class DBResponse(Of PayloadType) : Inherits DBResponseBase

    ''' <summary>
    ''' The counter is incremented before use and lives in the non-generic base, so RequestIDs run
    ''' 1, 2, 3 across all payload types.
    ''' </summary>
    Public Shared Function MakeResponse() As DBResponse(Of PayloadType)
        TotalRequests += 1
        Return New DBResponse(Of PayloadType)(TotalRequests, Date.Now)
    End Function

    Private Sub New(requestID As Long, requestTime As DateTime)
        Me.RequestID = requestID
        Me.RequestTime = requestTime
    End Sub
    Property PayloadData As PayloadType

    ''' <summary>
    ''' Assigning StatusCode here also records AnswerTime as the current time.
    ''' </summary>
    Friend Sub Wrap(response As Microsoft.Azure.Documents.Client.StoredProcedureResponse(Of PayloadType))
        With response
            StatusCode = .StatusCode
            PayloadData = .Response
        End With
    End Sub
End Class


Public MustInherit Class DBResponseBase
    Property RequestID As Long
    Property RequestTime As DateTime
    Property AnswerTime As DateTime
    Protected Shared TotalRequests As Long
    Public Property StatusCode As HttpStatusCode
        Get
            Return _StatusCode
        End Get
        Set(value As HttpStatusCode)
            _StatusCode = value
            AnswerTime = DateTime.Now
        End Set
    End Property
    Private _StatusCode As HttpStatusCode

    Public Property CaughtException As Exception
        Get
            Return _CaughtException
        End Get
        Set(value As Exception)
            _CaughtException = value
            ' Success only moves from True to False; setting the exception back to Nothing
            ' afterwards does not restore it.
            If value IsNot Nothing Then _Success = False
        End Set
    End Property
    Private _CaughtException As Exception

    Private _Success As Boolean = True
    ReadOnly Property Success As Boolean
        Get
            Return _Success
        End Get
    End Property
End Class
