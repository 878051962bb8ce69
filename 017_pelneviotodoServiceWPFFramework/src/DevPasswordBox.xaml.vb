' On every password change, computes a salted hash of the entered password and stores it on the
' shared ViewDevAuthorization instance. The hash comes from the locator's password hasher, using
' the fixed GUID salt. Only the hash is written out. Any exception is swallowed and leaves the
' previous Hash in place.
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.WPFFramework.ViewModel
Imports System.Windows
Imports System.Windows.Controls

Public Class DevPasswordBox

    Dim _Salt As Guid = New Guid("277B0130-B114-4C7B-8541-53948FF7E7EB")

    Private Sub PasswordBox_PasswordChanged(sender As Object, e As RoutedEventArgs)

        Try

            Dim pb As PasswordBox = CType(sender, PasswordBox)

            ' Only passwords of 7 or more characters are hashed; shorter ones clear the
            ' Hash.
            If pb.SecurePassword.Length > 6 Then
                ViewDevAuthorization.Instance.Hash = TodoServiceLocator.PasswordMatcher.Hasher.GetHash(pb.SecurePassword, _Salt)
            Else
                ViewDevAuthorization.Instance.Hash = Nothing
            End If

            pb = Nothing

        Catch ex As Exception
            'Nicht gut :-)

        End Try

    End Sub


End Class
