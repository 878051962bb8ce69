' Adapts a typed action to GongSolutions' IDropTarget. Dragged data that is non-null, of
' TargetType and passes the optional predicate gets the configured effect while hovering, and is
' handed to the action on drop. DragOver and Drop share the same acceptance test, so anything
' shown as droppable is also what gets acted on.
Imports GongSolutions.Wpf.DragDrop
Imports pelnevio.Common.Logging
Imports NLog

Public Class DropHandler(Of TargetType)
    Implements GongSolutions.Wpf.DragDrop.IDropTarget

    Private _AcceptedEffect As DragDropEffects = DragDropEffects.None
    Private _DropAction As Action(Of TargetType)
    Private _Predicate As Predicate(Of TargetType)

    Private Shared ReadOnly log As LogService = New LogService(LogManager.GetCurrentClassLogger())

    Sub New(dropAction As Action(Of TargetType), Optional predicate As Predicate(Of TargetType) = Nothing, Optional acceptedEffect As DragDropEffects = DragDropEffects.Copy)
        _AcceptedEffect = acceptedEffect
        _DropAction = dropAction
        If predicate Is Nothing Then
            ' With no predicate, every item of TargetType is accepted.
            _Predicate = Function(x) True
        Else
            _Predicate = predicate
        End If
    End Sub

    Private Function IsDropAccepted(dropInfo As IDropInfo) As Boolean
        Return dropInfo.Data IsNot Nothing AndAlso TypeOf (dropInfo.Data) Is TargetType AndAlso _Predicate.Invoke(dropInfo.Data)
    End Function


    Public Sub DragOver(dropInfo As IDropInfo) Implements GongSolutions.Wpf.DragDrop.IDropTarget.DragOver
        If IsDropAccepted(dropInfo) Then
            ' The effect chosen here is what the drag shows over this target; rejected data shows
            ' None.
            dropInfo.Effects = _AcceptedEffect
        Else
            dropInfo.Effects = DragDropEffects.None
        End If
    End Sub

    Public Sub Drop(dropInfo As IDropInfo) Implements GongSolutions.Wpf.DragDrop.IDropTarget.Drop
        Try
            If IsDropAccepted(dropInfo) Then _DropAction.Invoke(dropInfo.Data)
        Catch ex As Exception
            ' Exceptions from the drop action are logged and not rethrown, so they never leave
            ' Drop.
            log.Error(ex, "Could not Perform Drop Action")
        End Try
    End Sub
End Class
