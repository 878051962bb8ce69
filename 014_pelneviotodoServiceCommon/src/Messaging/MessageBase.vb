' Message types: an empty base with a protected constructor, a completion message carrying a
' command ID, and a separate base that holds the sending object.
Namespace Messaging

Public Class CommandDoneMessage
    Inherits MessageBase

    Public CommandID As Integer

    Public Sub New()

    End Sub

End Class

Public MustInherit Class MessageBase

    Protected Sub New()

    End Sub

End Class

Public MustInherit Class MessageBaseWithSender

    Public ReadOnly Sender As Object

    Public Sub New(sender As Object)
        Me.Sender = sender
    End Sub

End Class

End Namespace
