' Code-behind for a password change form. It scores the new password as it is typed and exposes
' text, colour and score details derived from that score for binding. On submit it runs strength,
' match and breach checks before handing the current and new passwords to the bound
' IPasswordHandler. Every outcome is sent as a CurrentUserPasswordChanged message through the
' shared messenger, whether it is a local rejection or the handler's own PasswordChanged result.
' CalculateStrength sets PasswordStrength, then OnPasswordUpdated announces the properties derived
' from it.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media
Imports pelnevio.Common.WPFControls
Imports pelnevio.todoService.Common

Public Class PasswordChangerView
    Implements INotifyPropertyChanged

    Private WeakColor As Color = Colors.Red
    Private StrongColor As Color = Colors.Green

    ''' <summary>
    ''' -1 means nothing has been typed yet and -2 means the entry is too short; any other value is
    ''' a handler score, which PasswordColor treats as a percentage.
    ''' </summary>
    Private _PasswordStrength As Integer = -1

    Public ReadOnly Property PasswordColor As SolidColorBrush
        Get
            ' Before anything is typed, the theme's primary colour is used. After that, red falls
            ' and green rises with the score in scRGB: 25 gives p = 0.25, red 1.5 and green 0.5,
            ' while 50 gives red and green both at 1.
            If PasswordStrength < 0 Then
                Return New SolidColorBrush(ExportResources.CurrentStyle.Primary(StyleModel.MDColorVariants.Standard))
            Else
                Dim p As Single = PasswordStrength / 100.0
                Dim c As Color
                c = System.Windows.Media.Color.FromScRgb(1, 2 * (1.0 - p), 2 * p, 0)
                Return New SolidColorBrush(c)
            End If
        End Get
    End Property

    Public ReadOnly Property PasswordInfo As String
        Get
            ' The two sentinels are matched first; any other value below 20, negatives included,
            ' reads as very weak, and 80 or more reads as very strong.
            Select Case _PasswordStrength
                Case -2
                    Return "Kennwort ist zu kurz"
                Case -1
                    Return "Warte auf neues Kennwort"
                Case < 20
                    Return "Sehr Schwach"
                Case < 40
                    Return "Schwach"
                Case < 60
                    Return "Gut"
                Case < 80
                    Return "Stark"
                Case Else
                    Return "Sehr Stark"
            End Select
        End Get
    End Property

    Public Property PasswordStrength As Integer
        Get
            Return _PasswordStrength
        End Get
        Set(value As Integer)
            _PasswordStrength = value
            RaisePropertyChanged("PasswordStrength")
        End Set
    End Property
    Public Shared ReadOnly PasswordHandlerProperty As DependencyProperty =
                           DependencyProperty.Register("PasswordHandler", GetType(pelnevio.Common.Utilities.IPasswordHandler),
                                                       GetType(PasswordChangerView), New PropertyMetadata(AddressOf OnHandlerChanged))
    Public Property PasswordHandler As pelnevio.Common.Utilities.IPasswordHandler
        Get
            Return GetValue(PasswordHandlerProperty)
        End Get
        Set(value As pelnevio.Common.Utilities.IPasswordHandler)
            SetValue(PasswordHandlerProperty, value)
        End Set
    End Property

    Private Shared Sub OnPasswordChanged(sender As Object, arg As pelnevio.Common.Utilities.PasswordChangedEventArgs)
        RaisePWC(arg.Result)
    End Sub

    ''' <summary>
    ''' Moves the PasswordChanged subscription from the old handler to the new one, so a replaced
    ''' handler no longer reports into the messenger.
    ''' </summary>
    Private Shared Sub OnHandlerChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If e.OldValue IsNot Nothing Then
            RemoveHandler DirectCast(e.OldValue, pelnevio.Common.Utilities.IPasswordHandler).PasswordChanged, AddressOf OnPasswordChanged
        End If

        If e.NewValue IsNot Nothing Then
            AddHandler DirectCast(e.NewValue, pelnevio.Common.Utilities.IPasswordHandler).PasswordChanged, AddressOf OnPasswordChanged
        End If
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Six or more characters are scored by the handler, one to five give -2 and an empty box gives
    ''' -1; the derived properties are then announced again.
    ''' </summary>
    Private Sub CalculateStrength(sender As Object, e As RoutedEventArgs)
        If _NewPassword.SecurePassword.Length >= 6 Then
            PasswordStrength = PasswordHandler.PasswordScore(_NewPassword.SecurePassword)
        ElseIf _NewPassword.SecurePassword.Length > 0 Then
            PasswordStrength = -2
        Else
            PasswordStrength = -1
        End If

        OnPasswordUpdated()
    End Sub

    ''' <summary>
    ''' Null until a handler with score details is bound; it is read again whenever
    ''' OnPasswordUpdated announces it.
    ''' </summary>
    Public ReadOnly Property ScoreDetails As DataView
        Get
            If PasswordHandler Is Nothing OrElse PasswordHandler.ScoreDetails Is Nothing Then
                Return Nothing
            End If

            Return PasswordHandler.ScoreDetails.DefaultView
        End Get
    End Property

    Public Sub ClearAll()
        Me._NewPassword.Clear()
        Me._RepeatPassword.Clear()
        Me._CurrentPassword.Clear()
    End Sub

    ''' <summary>
    ''' Both entries are hashed with the same hasher and arguments, and the hashes are compared
    ''' instead of the two secure strings.
    ''' </summary>
    Private Function NewPasswordsMatch() As Boolean
        Dim hasher = TodoServiceLocator.PasswordMatcher.Hasher

        Return Hasher.GetHash(_NewPassword.SecurePassword, Guid.Empty) = Hasher.GetHash(_RepeatPassword.SecurePassword, Guid.Empty)
    End Function

    ''' <summary>
    ''' Local rejections and handler results all pass through here, so listeners receive them in the
    ''' same message shape.
    ''' </summary>
    Private Shared Sub RaisePWC(result As pelnevio.Common.Utilities.PasswordChangedEventArgs.PasswordChangedResults)
        WPFServiceLocator.Messenger.Send(New Common.CurrentUserPasswordChanged With {
            .Info = New pelnevio.Common.Utilities.PasswordChangedEventArgs With {.Result = result}
        })
    End Sub

    Private Sub OnPasswordUpdated()
        RaisePropertyChanged("ScoreDetails")
        RaisePropertyChanged("PasswordInfo")
        RaisePropertyChanged("PasswordColor")
    End Sub

    Private Sub RaisePropertyChanged(PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub

    ''' <summary>
    ''' The checks stop at the first failure: strength below 40 (which includes the -1 and -2
    ''' sentinels), then mismatched entries, then the breached-password lookup.
    ''' </summary>
    Private Async Sub DoSetPassword_Click(sender As Object, e As RoutedEventArgs)
        If PasswordStrength < 40 Then
            RaisePWC(pelnevio.Common.Utilities.PasswordChangedEventArgs.PasswordChangedResults.NewPasswordTooWeak)
        Else
            If Not NewPasswordsMatch() Then
                RaisePWC(pelnevio.Common.Utilities.PasswordChangedEventArgs.PasswordChangedResults.PasswordsDontMatch)
            Else
                If PasswordHandler Is Nothing Then
                    Throw New pelnevio.Common.Utilities.SecurityException("PasswordHandler not set")
                End If

                '2 Check if new password is "safe" (not Pwned)
                Dim PasswordIsBlacklisted As Boolean = Await WebClient.PwnedPasswords.IsPasswordPwned(_NewPassword.SecurePassword, Nothing)

                '3 Set NewPassword if it has not been pwned
                If (PasswordIsBlacklisted) Then
                    RaisePWC(pelnevio.Common.Utilities.PasswordChangedEventArgs.PasswordChangedResults.PasswordPwned)
                Else
                    ' No message is sent here; the handler's result arrives through its
                    ' PasswordChanged event.
                    Me.PasswordHandler.SetNewPassword(Me._CurrentPassword.SecurePassword, Me._NewPassword.SecurePassword, TodoServiceLocator.PasswordMatcher)

                End If
            End If

        End If

        ' All three boxes are emptied after every attempt that completes, so a rejected password
        ' must be typed again; the exception above skips this step.
        ClearAll()
    End Sub
End Class
