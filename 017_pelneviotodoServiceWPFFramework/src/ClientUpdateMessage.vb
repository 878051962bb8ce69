''' <summary>
''' Broadcasts which part of the client changed. Send wraps a ChangeSources value in a new message
''' and publishes it through the WPFServiceLocator messenger. Because the constructor is private,
''' Send is the only way to create one.
''' </summary>
Public Class ClientUpdateMessage

    Public ChangeSource As ChangeSources

    Private Sub New(source As ChangeSources)
        ChangeSource = source
    End Sub

    Public Shared Sub Send(whatChanged As ChangeSources)
        WPFServiceLocator.Messenger.Send(Of ClientUpdateMessage)(New ClientUpdateMessage(whatChanged))
    End Sub

    Public Enum ChangeSources As Integer
        ModelDefinition = 0
        XAMLTemplates = 1
        Script = 2
        Workspace = 3
        Behavior = 4
    End Enum
End Class
