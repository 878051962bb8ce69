Namespace Extensions

    ''' <summary>
    ''' What an IDropTarget of this library learns about a drag over or a drop on an element: the
    ''' element (VisualTarget), the object it stands for (Target), the dragged data, and the effect
    ''' and indicator icon that the handler chooses.
    ''' </summary>
    Public Class DropInfo

        ''' <summary>
        ''' Data dragged with a DragInfo of this library: the DragInfo's Data.
        ''' </summary>
        Public Sub New(sender As Object, e As DragEventArgs, dragInfo As DragInfo, format As String)
            Me.New(sender, e, format)
            Me.DragInfo = dragInfo
            If dragInfo IsNot Nothing Then
                Data = dragInfo.Data
            End If
        End Sub

        ''' <summary>
        ''' Data dragged in from outside: the event's data in the given format, if it has one.
        ''' </summary>
        Public Sub New(sender As Object, e As DragEventArgs, format As String)
            VisualTarget = TryCast(sender, UIElement)
            Effects = DragDropEffects.None
            If e IsNot Nothing Then
                If e.Data IsNot Nothing AndAlso format IsNot Nothing AndAlso e.Data.GetDataPresent(format) Then
                    Data = e.Data.GetData(format)
                End If
            End If
        End Sub

        Public Property Data As Object
        Public Property DragInfo As DragInfo
        Public Property VisualTarget As UIElement
        Public Property Target As Object
        Public Property Effects As DragDropEffects
        Public Property IndicatorIcon As String
    End Class
End Namespace
