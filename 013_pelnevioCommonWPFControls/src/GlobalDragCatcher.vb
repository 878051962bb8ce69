' Tracks at most one drag in progress as an observable object and announces its start and end
' through an MvvmLight IMessenger. IsDragging is derived from CurrentDragInfo, so both properties
' raise change notification together. A start sends a message carrying the drop info, and a stop
' sends a shared stop message.
Imports GalaSoft.MvvmLight
Imports GalaSoft.MvvmLight.Messaging
Imports GongSolutions.Wpf.DragDrop
Imports pelnevio.Common.Logging

Public Class GlobalDragCatcher
    Inherits ObservableObject
    Public Sub New(messenger As IMessenger)
        _Messenger = messenger
    End Sub

    Private ReadOnly _Messenger As IMessenger

    Public ReadOnly Property CurrentDragInfo As IDropInfo
        Get
            Return _CurrentDragInfo
        End Get
    End Property

    Private _CurrentDragInfo As IDropInfo

    Public ReadOnly Property IsDragging As Boolean
        Get
            Return _CurrentDragInfo IsNot Nothing
        End Get
    End Property

    Public Sub DraggingStarts(dropInfo As IDropInfo)
        ' A second start during a drag is ignored, so the first drop info stays until
        ' DraggingHasStopped. Passing Nothing changes nothing and sends no message.
        If IsDragging Then Return

        If [Set](Function() CurrentDragInfo, _CurrentDragInfo, dropInfo) Then
            RaisePropertyChanged(Function() IsDragging)
            _Messenger.Send(New DraggingStartsMessage() With {.DropInfo = dropInfo})
        End If
    End Sub

    Public Sub DraggingHasStopped()
        ' Set returns False when no drag is recorded, so stopping twice raises no notification and
        ' sends no second message.
        If [Set](Function() CurrentDragInfo, _CurrentDragInfo, Nothing) Then
            RaisePropertyChanged(Function() IsDragging)
            _Messenger.Send(_DraggingStopsMessage)
        End If
    End Sub

    Public MustInherit Class DraggingMessageBase

    End Class

    Public Class DraggingStopsMessage
        Inherits DraggingMessageBase
    End Class

    Public Class DraggingStartsMessage
        Inherits DraggingMessageBase

        Public DropInfo As IDropInfo

    End Class

    ''' <summary>
    ''' A single instance is reused for every stop message, since the stop message carries no data.
    ''' </summary>
    Private _DraggingStopsMessage As New DraggingStopsMessage
End Class
