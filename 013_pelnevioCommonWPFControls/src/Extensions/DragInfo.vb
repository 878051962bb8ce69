' Holds the state of one drag gesture. The constructor captures it from the mouse-down event that
' starts the drag, and a drag source such as DefaultDragHandler fills it in later. The constructor
' records position, button and visual source, and payload properties stay empty until a handler
' sets them.
Imports System.Windows
Imports pelnevio.Common.Extensions
Imports pelnevio.Common.Collections
Imports pelnevio.Common.Utilities

Namespace Extensions


Public Class DragInfo

    Private _ID As Guid

    ''' <summary>
    ''' Created on the first read and then kept, so every read on one instance returns the same
    ''' Guid.
    ''' </summary>
    Public ReadOnly Property ID As Guid
        Get
            If _ID = Guid.Empty Then
                _ID = Guid.NewGuid()
            End If
            Return _ID
        End Get
    End Property

    Public Property Data As Object
    Public Property ExternalData As Object
    Public ReadOnly Property ExternalDataFormat As String
        Get
            Return "whatsthis"
        End Get
    End Property
    Public Property DragStartPosition As Point
    Public Property Effects As DragDropEffects
    Public Property MouseButton As Input.MouseButton
    Public Property SourceCollection As Object
    Public Property SourceItem As Object
    Public Property SourceItems As IEnumerable

    Public Property VisualSource As UIElement
    Public Property VisualSourceItem As UIElement

    Public Sub New(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Try
            DragStartPosition = e.GetPosition(Nothing)
            Effects = DragDropEffects.Copy
            MouseButton = e.ChangedButton

            Dim s As UIElement = TryCast(sender, UIElement)

            If s IsNot Nothing Then
                ' An attached VisualSource on the sender redirects the drag to another element.
                ' Without one, the sender itself is the source.
                VisualSource = TryCast(s.GetValue(Interaction.VisualSourceProperty), UIElement)

                If VisualSource Is Nothing Then
                    VisualSource = s
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Property FistContactPosition As Point

    ''' <summary>
    ''' Assigning detaches the current adorner before replacing it. The backing field is Shared, so
    ''' all instances share one adorner, and a new assignment removes the one set by any earlier
    ''' drag.
    ''' </summary>
    Public Property DragAdorner As DragAdorner
        Get
            Return m_DragAdorner
        End Get
        Set(value As DragAdorner)
            If m_DragAdorner IsNot Nothing Then
                m_DragAdorner.Detatch()
            End If

            m_DragAdorner = value
        End Set
    End Property

    Private Shared m_DragAdorner As DragAdorner

    Public Property Dragging As Boolean
End Class
End Namespace
