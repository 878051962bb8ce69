Namespace Global.pelnevio.todoService.Common

    ''' <summary>
    ''' Messenger message: the outcome of the current user's attempt to change the password
    ''' (sent by PasswordChangerView, received by ViewUserData).
    ''' </summary>
    Public Class CurrentUserPasswordChanged
        Public Property Info As pelnevio.Common.Utilities.PasswordChangedEventArgs
    End Class

End Namespace
