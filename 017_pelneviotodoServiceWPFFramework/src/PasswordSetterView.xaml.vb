' Code-behind for a form that sets a password without asking for the current one. When clicked, it
' passes the new entry straight to the bound handler's OverridePassword, with no strength, match
' or breach checks.
Imports System.Windows
Imports pelnevio.todoService.Common

Public Class PasswordSetterView
    Public Shared ReadOnly PasswordHandlerProperty As DependencyProperty =
                           DependencyProperty.Register("PasswordHandler", GetType(pelnevio.Common.Utilities.IPasswordHandler),
                                                       GetType(PasswordSetterView), New PropertyMetadata(Nothing))

    Public Property PasswordHandler As pelnevio.Common.Utilities.IPasswordHandler
        Get
            Return GetValue(PasswordHandlerProperty)
        End Get
        Set(value As pelnevio.Common.Utilities.IPasswordHandler)
            SetValue(PasswordHandlerProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Does nothing while no handler is bound.
    ''' </summary>
    Private Sub DoSetPassword_Click(sender As Object, e As RoutedEventArgs)
        If Me.PasswordHandler IsNot Nothing Then
            Me.PasswordHandler.OverridePassword(Me._NewPassword.SecurePassword, TodoServiceLocator.PasswordMatcher)
        End If
    End Sub
End Class
