Imports System.Runtime.CompilerServices
Imports System.Windows.Input
Imports GalaSoft.MvvmLight.CommandWpf
Imports pelnevio.todoService.Common.Authentication
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.todoService.MaterialDesign
Imports pelnevio.todoService.ViewModel
Imports pelnevio.todoService.WPFFramework.ViewModel

Namespace ViewModel

''' <summary>
''' Shared dialog view model that decides whether developer tools are shown; ShowDevTools changes
''' only through ValidateNowCommand and ToggleOff.
''' </summary>
Public Class ViewDevAuthorization
    Inherits GenericViewModelBase

    Private _ShowDevTools As Boolean = False

    Public ReadOnly Property ShowDevTools As Boolean
        Get
            Return _ShowDevTools
        End Get
    End Property

    ''' <summary>
    ''' Goes through Set so bindings see the change, which lets the settings toggle hide the tools
    ''' without reopening this dialog.
    ''' </summary>
    Public Sub ToggleOff()
        [Set](Of Boolean)(NameOf(ShowDevTools), _ShowDevTools, False)
    End Sub

    Private Shared _Instance As ViewDevAuthorization

    Public Shared ReadOnly Property Instance As ViewDevAuthorization
        Get
            ' Created lazily on first access and then reused, so the entered values and Feedback
            ' persist between openings of the dialog.
            If _Instance Is Nothing Then _Instance = New ViewDevAuthorization
            Return _Instance
        End Get
    End Property

    ''' <summary>
    ''' Plain auto-property without change notification; Clear empties it together with Hash.
    ''' </summary>
    Public Property AuthToken As String

    Private _Hash As String

    Public Property Hash As String
        Get
            Return _Hash
        End Get
        Set(value As String)
            [Set](Of String)(NameOf(Hash), _Hash, value)
        End Set
    End Property

    ''' <summary>
    ''' The value that the entered Hash must equal exactly before the token is checked at all.
    ''' </summary>
    Private Const _DEVHASH As String = "<DEV_PASSWORD_HASH>"

    Private _Feedback As String = "Warte auf Login..."

    Public Property Feedback As String
        Get
            Return _Feedback
        End Get
        Set(value As String)
            [Set](Of String)(NameOf(Feedback), _Feedback, value)
        End Set
    End Property

    ''' <summary>
    ''' Awaits validation and stores its result in ShowDevTools with change notification, so a
    ''' failed attempt also leaves the tools switched off.
    ''' </summary>
    Private _ValidateNowCommand As ICommand = New RelayCommand(Async Sub()
                                                                   [Set](Of Boolean)(NameOf(ShowDevTools), _ShowDevTools, Await ValidateAsync())
                                                               End Sub)

    Public ReadOnly Property ValidateNowCommand As ICommand
        Get
            Return _ValidateNowCommand
        End Get
    End Property

    Private _LoginInProgress As Boolean

    Public Property LoginInProgress As Boolean
        Get
            Return _LoginInProgress
        End Get
        Set(value As Boolean)
            [Set](Of Boolean)(NameOf(LoginInProgress), _LoginInProgress, value)
        End Set
    End Property

    Public Sub Clear()
        AuthToken = ""
        Hash = ""
    End Sub

    Public Enum DevLoginMode
        Normal
        Backend
        AsUser
    End Enum

    Public Property LoginMode As DevLoginMode = DevLoginMode.Normal

    Private Sub New()
        MyBase.New("Entwickler-Authentifizierung", "safe")
    End Sub


    ''' <summary>
    ''' Checks in two steps: Hash must match the constant, and only then is AuthToken sent to Authy
    ''' for the fixed user ID; Feedback reports which step failed or that login succeeded.
    ''' </summary>
    Public Async Function ValidateAsync() As Task(Of Boolean)
        LoginInProgress = True
        Dim showLoginControls As Boolean = False
        If _Hash <> _DEVHASH Then
            Feedback = "Das Passwort ist falsch"
        Else
            Using auth = New Common.Authentication.Authy(Nothing)
                Dim Response = Await auth.AuthenticateAsync(New Common.Authentication.Authy.Info With {.UserID = "<AUTHY_USER_ID>", .Token = AuthToken})
                If Not Response.IsAuthenticated Then
                    Feedback = "Das Auth-Token wurde nicht akzeptiert"
                Else
                    Feedback = "Anmeldung erfolgreich"
                End If
                showLoginControls = Response.IsAuthenticated
            End Using
        End If
        ' After either outcome LoginInProgress stays true for two more seconds before clearing;
        ' the return value is true only when Authy accepted the token.
        Await Task.Delay(2000)
        LoginInProgress = False
        Return showLoginControls
    End Function

End Class

End Namespace
