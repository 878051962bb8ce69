''' <summary>
''' A short message for the user, sent through the messenger under the token of the
''' NotificationControl (or toaster) that shows it.
''' </summary>
Public Class UserNotification

    Public Sub New(message As String)
        Me.Message = message
    End Sub

    Public Property Message As String

    Public Overrides Function ToString() As String
        Return Message
    End Function
End Class
