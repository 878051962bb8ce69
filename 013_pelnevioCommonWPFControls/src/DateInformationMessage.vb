' Carries a key date and an arbitrary payload as a message published over MVVM Light messaging.
' Callers go through the shared Send, because the constructor is private.
Imports GalaSoft.MvvmLight.Messaging
Imports pelnevio.todoService.Common

Public Class DateInformationMessage
Inherits EventArgs

    Public KeyDate As Date
    Public Data As Object

    Private Sub Send(Optional token As Object = Nothing)
        Dim msg = TodoServiceLocator.GetService(Of IMessenger)
        ' Falls back to the default messenger when the locator supplies none.
        If msg Is Nothing Then msg = Messenger.Default
        If token Is Nothing Then
            msg.Send(Me)
        Else
            msg.Send(Me, token)
        End If
    End Sub

    Public Shared Sub Send(keyDate As Date, data As Object, Optional token As Object = Nothing)
        Dim msg As New DateInformationMessage(keyDate, data)
        msg.Send(token)
    End Sub

    Private Sub New(keyDate As Date, data As Object)
        Me.KeyDate = keyDate
        Me.Data = data
    End Sub

End Class
