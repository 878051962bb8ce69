Imports GalaSoft.MvvmLight.Messaging

Namespace ViewModel

Public Class ViewModelStateChangedMessage
    ''' <summary>
    ''' Values can be combined: IsSelectedChanged Or IsDirtyChanged gives 3, and both
    ''' IsSelectedChanged and IsDirtyChanged then return True.
    ''' </summary>
    <Flags>
    Public Enum ChangedStates
        None = 0
        IsSelectedChanged = 1
        IsDirtyChanged = 2
        IsFilterChanged = 4
    End Enum
    Public Source As ViewModelBase
    Public Changes As ChangedStates

    Private Sub New(source As ViewModelBase, changes As ChangedStates)
        Me.Source = source
        Me.Changes = changes
    End Sub
    Public Shared Sub Send(source As ViewModelBase, changes As ChangedStates)
        TodoServiceLocator.GetService(Of IMessenger).Send(New ViewModelStateChangedMessage(source, changes))
    End Sub
    ''' <summary>
    ''' With a token, only recipients registered under the same token receive the message.
    ''' </summary>
    Public Shared Sub Send(source As ViewModelBase, changes As ChangedStates, token As String)
        TodoServiceLocator.GetService(Of IMessenger).Send(New ViewModelStateChangedMessage(source, changes), token)
    End Sub
    Public Function IsSelectedChanged() As Boolean
        Return Changes.HasFlag(ChangedStates.IsSelectedChanged)
    End Function
    Public Function IsDirtyChanged() As Boolean
        Return Changes.HasFlag(ChangedStates.IsDirtyChanged)
    End Function
    Public Function IsFilterChanged() As Boolean
        Return Changes.HasFlag(ChangedStates.IsFilterChanged)
    End Function
End Class

Public Class ViewModelClosed
    Public ContainerID As String

    Private Sub New(containerID As String)
        Me.ContainerID = containerID
    End Sub
    ''' <summary>
    ''' Sent by ViewModelBase.OnClosed with the ID of the view model's container.
    ''' </summary>
    Public Shared Sub Send(containerID As String)
        TodoServiceLocator.GetService(Of IMessenger).Send(New ViewModelClosed(containerID))
    End Sub
End Class

Public Class ValuesChangedMessage
    Private Sub New()
    End Sub
    ''' <summary>
    ''' Uses the source's UniqID as the token, so a recipient must register with that UniqID to
    ''' receive it.
    ''' </summary>
    Public Shared Sub Send(source As ViewModelBase)
        TodoServiceLocator.GetService(Of IMessenger).Send(New ValuesChangedMessage(), source.UniqID)
    End Sub
End Class

End Namespace
