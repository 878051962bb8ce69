' A developer login dialog that exposes two relay commands taking a Boolean. Login awaits
' ViewDevAuthorization.Instance.ValidateAsync, and only when that returns True does it set
' LoginMode: a True parameter selects Backend, False selects AsUser. Login always closes with
' DialogResult True, while Cancel closes with whatever Boolean it is given.
Imports pelnevio.Common.Logging
Imports pelnevio.todoService.WPFFramework.ViewModel
Imports System.Windows.Input
Imports GalaSoft.MvvmLight.CommandWpf

Public Class DeveloperLoginView
    Private Shared ReadOnly log As LogService = New LogService(NLog.LogManager.GetCurrentClassLogger)

    Private _LoginCommand As ICommand = (New RelayCommand(Of Boolean)(AddressOf LoginCommandExecute, False))
    Public ReadOnly Property LoginCommand As ICommand
        Get
            Return _LoginCommand
        End Get
    End Property

    Private _CancelCommand As ICommand = (New RelayCommand(Of Boolean)(AddressOf CancelCommandExecute, False))
    Public ReadOnly Property CancelCommand As ICommand
        Get
            Return _CancelCommand
        End Get
    End Property

    ''' <summary>
    ''' The parameter becomes the dialog result directly, so a cancel bound with True still reports
    ''' success to ShowDialog.
    ''' </summary>
    Private Sub CancelCommandExecute(cont As Boolean)
        Me.DialogResult = cont
        Me.Close()

    End Sub

    ''' <summary>
    ''' Async Sub, so the caller does not wait: the window closes only after ValidateAsync
    ''' completes.
    ''' </summary>
    Private Async Sub LoginCommandExecute(obj As Boolean)
        If Await ViewDevAuthorization.Instance.ValidateAsync Then
            If obj Then
                ViewDevAuthorization.Instance.LoginMode = ViewDevAuthorization.DevLoginMode.Backend
            Else
                ViewDevAuthorization.Instance.LoginMode = ViewDevAuthorization.DevLoginMode.AsUser
            End If
        End If

        Me.DialogResult = True
        Me.Close()
    End Sub

End Class
