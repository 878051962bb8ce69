' Code-behind for the login screen, with all login state held by the ViewLoginHandler found in the
' DataContext. On load it gives the handler the progress checklist resource, focuses the password
' or email box, and registers a toast that shows the handler's LoginProblemMessage. The click path
' checks the email and password before it starts login progress and the login itself. Validation
' and Caps Lock warnings are written into that same message property, so they surface as toasts.
Imports System.Windows
Imports System.Windows.Input
Imports pelnevio.todoService.WPFFramework.ViewModel
Imports pelnevio.Common.WPFControls
Imports pelnevio.Common.Utilities

Public Class LoginView

    Private ReadOnly Property LoginHandler As ViewLoginHandler
        Get
            ' The DataContext is converted implicitly, so a DataContext of another type fails on
            ' first access.
            Return Me.DataContext
        End Get
    End Property

    Private Sub PictureButton_Click(sender As Object, e As RoutedEventArgs)
        Try
            AssertAndStartLogin()
        Catch ex As Exception
            ' Every failure from validation or from starting the login is rethrown as a
            ' SecurityException that wraps the original.
            Throw New Security.SecurityException("Error in Login Start", ex)
        End Try
    End Sub

    Private Sub AssertAndStartLogin()
        ' The debug path skips both checks and passes Nothing as the password.
        If DebugSettings.SkipLoginPassword Then
            LoginHandler.StartLoginProgress()
            LoginHandler.StartLogin(Nothing)
        Else
            If LoginHandler.UserEmail.Trim.Length = 0 Then
                LoginHandler.LoginProblemMessage = "Geben Sie Ihre E-Mail-Adresse ein"
            ElseIf _UserPassword.SecurePassword.Length = 0 Then
                LoginHandler.LoginProblemMessage = "Geben Sie Ihr Kennwort ein"
            Else
                LoginHandler.StartLoginProgress()
                LoginHandler.StartLogin(_UserPassword.SecurePassword)
            End If

            ' The password box is cleared after each non-debug attempt, whether or not it passed
            ' validation, so the password must be typed again.
            _UserPassword.Clear()
        End If
    End Sub

    Private Sub LoginView_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim list = Me.FindResource("LoginProgress")

        'bind progress bar from xaml
        LoginHandler.LoginProgressSteps = CType(list, ChecklistProgressbarControl).Items

        ' A remembered, non-empty email puts the focus straight on the password box.
        If LoginHandler.RememberUserEmail AndAlso Not LoginHandler.UserEmail = "" Then
            _UserPassword.Focus()
        Else
            _UserEmail.Focus()
        End If

        Toaster.Register(LoginHandler, NameOf(ViewLoginHandler.LoginProblemMessage), Me, New Toaster.Settings With {
                .Location = CType(7, Xceed.Wpf.Toolkit.MaterialToastLocationEnum)
            }
        )
    End Sub

    Private Sub _CheckForCapsLock(sender As Object, e As KeyEventArgs)
        If (Keyboard.GetKeyStates(Key.CapsLock) And KeyStates.Toggled) = KeyStates.Toggled Then
            LoginHandler.LoginProblemMessage = "Sie haben die Feststelltaste aktiviert"
        Else
            LoginHandler.LoginProblemMessage = ""
        End If
    End Sub
End Class
