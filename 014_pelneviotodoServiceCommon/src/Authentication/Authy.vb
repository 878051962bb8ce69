' Provides an abstract authenticator that reports progress through a change-notifying
' CurrentState, and a concrete one that checks a user-entered token with the Authy service.
' AuthenticateAsync checks the input type, stores the input and runs the verification on a pooled
' thread. Every failure, whether the input has the wrong type or verification raises an error,
' comes back as an AuthenticationResponse with IsAuthenticated False and the exception attached,
' not as a faulted task.
Imports Authy.Net
Imports pelnevio.Common.Logging

Namespace Authentication
Public MustInherit Class AuthenticatorBase
    Inherits GalaSoft.MvvmLight.ObservableObject
    Implements IAuthenticator, IDisposable

    Private _CurrentState As String
    Public Property CurrentState() As String
        Get
            Return _CurrentState
        End Get
        Set(ByVal value As String)
            ' MvvmLight's Set assigns and raises PropertyChanged only when the value differs, so
            ' bindings see each progress step; when called from _DoAuthWork this happens on the
            ' background thread.
            [Set](Of String)(Function() CurrentState, _CurrentState, value)
        End Set
    End Property

    Protected _User As FrameworkUser

    Sub New(ByVal frameworkUser As FrameworkUser)
        _User = frameworkUser
    End Sub

    Public MustOverride Sub _DisposeMe()
    Public MustOverride Function AuthenticateAsync(ByVal authInfo As AuthenticationInfo) As Task(Of AuthenticationResponse) Implements IAuthenticator.AuthenticateAsync

    Private disposedValue As Boolean 'Dient zur Erkennung redundanter Aufrufe.

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Ensures _DisposeMe runs at most once and only for a Dispose(True) call; the flag is set
        ' even when disposing is False.
        If Not Me.disposedValue Then
            If disposing Then
                _DisposeMe()
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ändern Sie diesen Code nicht. Fügen Sie Bereinigungscode in Dispose(disposing As Boolean) oben ein.
        Dispose(True)
    End Sub

End Class

Public Class Authy
    Inherits AuthenticatorBase

    Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger())

    Sub New(frameworkUser As FrameworkUser)
        MyBase.New(frameworkUser)
    End Sub

    Private Shared _ApiKey As String = "YOUR_AUTHY_API_KEY"

    Public Class Info
        Inherits AuthenticationInfo
        Public UserID As String 'In unserem Fall als e-mail-adresse
        Public Token As String 'Vom User eingegebner VerifikationsCode
    End Class

    Private _AuthyInfo As Info

    Public Overrides Sub _DisposeMe()
        _AuthyInfo = Nothing
    End Sub

    Public Overrides Function AuthenticateAsync(ByVal authInfo As AuthenticationInfo) As Task(Of AuthenticationResponse)

        Try
            ' A non-Info argument throws InvalidCastException here and is caught below; Nothing
            ' passes the cast and fails later in _DoAuthWork, inside that method's own handler.
            Dim info As Info = CType(authInfo, Info)
            _AuthyInfo = info
            Return Task.Run(Function() _DoAuthWork(info))
        Catch ex As Exception
            Return Task.FromResult(New AuthenticationResponse With {
                        .CaughtException = ex,
                        .IsAuthenticated = False
            })
        End Try
    End Function

    Private Function _DoAuthWork(ByVal info As Info) As AuthenticationResponse

        Try

            CurrentState = "Verbinde zu Authy Service"
            Dim client As New Global.Authy.Net.AuthyClient(_ApiKey, False)

            CurrentState = "Verifiziere Token"
            Dim response = client.VerifyToken(info.UserID, info.Token, False)

            CurrentState = $"Authy: {response.Message}"
            log.Debug(CurrentState)

            ' Authentication succeeds only on AuthyStatus.Success; the raw response is handed back
            ' so callers can read its message or status.
            Return New AuthenticationResponse With {
                .IsAuthenticated = response.Status = AuthyStatus.Success,
                .AuthenticationInfo = response,
                .CaughtException = Nothing
            }

        Catch ex As Exception
            Return New AuthenticationResponse With {
                .IsAuthenticated = False,
                .CaughtException = ex
            }

        End Try

    End Function

End Class
End Namespace
