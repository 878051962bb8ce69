' Fills a DragInfo with the payload for a drag started from an element. StartDrag prefers the
' element's attached DragData, then its DataContext if it is a FrameworkElement, then the element
' itself. ExternalData falls back to that same payload when none is attached.
Imports System.Windows
Imports System.Windows.Controls

Namespace Extensions


Public Class DefaultDragHandler
    Implements IDragSource

    Public Sub StartDrag(i As DragInfo) Implements IDragSource.StartDrag
        i.Effects = DragDropEffects.All
        i.Data = i.VisualSource.GetValue(Interaction.DragDataProperty)

        If i.Data Is Nothing Then
            Dim x = TryCast(i.VisualSource, FrameworkElement)
            If x IsNot Nothing Then
                i.Data = x.DataContext
            Else
                i.Data = i.VisualSource
            End If

        End If

        i.SourceCollection = i.VisualSource.GetValue(Interaction.SourceCollectionProperty)
        i.ExternalData = i.VisualSource.GetValue(Interaction.ExternalDataProperty)
        If i.ExternalData Is Nothing Then
            i.ExternalData = i.Data
        End If
    End Sub
End Class
End Namespace
