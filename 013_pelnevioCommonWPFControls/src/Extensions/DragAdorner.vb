Imports System.Windows.Media
Namespace Extensions

    ''' <summary>
    ''' The drag preview: shows its content in the adorner layer of the root element, at
    ''' MousePosition less Offset (the point where the source was grabbed).
    ''' </summary>
    Public Class DragAdorner
        Inherits Adorner

        ''' <summary>
        ''' GetAdornerLayer returns Nothing when the root has no adorner layer above it. The preview
        ''' is then never shown, and position updates and Detatch do nothing.
        ''' </summary>
        Private ReadOnly _AdornerLayer As AdornerLayer
        Private ReadOnly _Content As UIElement
        Private _MousePosition As Point

        Public Sub New(rootLayerElement As UIElement, content As UIElement)
            MyBase.New(rootLayerElement)
            _Content = content
            ' The content becomes this adorner's only visual child; VisualChildrenCount and
            ' GetVisualChild report it so WPF renders it.
            AddVisualChild(_Content)
            ' The preview ignores hit tests, so drag-over and drop events reach the elements under
            ' the cursor rather than the preview.
            IsHitTestVisible = False
            _AdornerLayer = AdornerLayer.GetAdornerLayer(rootLayerElement)
            If _AdornerLayer IsNot Nothing Then
                _AdornerLayer.Add(Me)
            End If
        End Sub

        Public Property Offset As Point

        Public Property MousePosition As Point
            Get
                Return _MousePosition
            End Get
            Set(value As Point)
                _MousePosition = value
                If _AdornerLayer IsNot Nothing Then
                    ' Update makes the layer re-render, which calls GetDesiredTransform with the
                    ' new position.
                    _AdornerLayer.Update(AdornedElement)
                End If
            End Set
        End Property

        Public Sub Detatch()
            If _AdornerLayer IsNot Nothing Then
                _AdornerLayer.Remove(Me)
            End If
        End Sub

        Protected Overrides ReadOnly Property VisualChildrenCount As Integer
            Get
                Return 1
            End Get
        End Property

        Protected Overrides Function GetVisualChild(index As Integer) As Visual
            Return _Content
        End Function

        Protected Overrides Function MeasureOverride(constraint As Size) As Size
            _Content.Measure(constraint)
            Return _Content.DesiredSize
        End Function

        Protected Overrides Function ArrangeOverride(finalSize As Size) As Size
            ' The content is arranged at the origin; it is moved only by the transform.
            _Content.Arrange(New Rect(finalSize))
            Return finalSize
        End Function

        Public Overrides Function GetDesiredTransform(transform As GeneralTransform) As GeneralTransform
            Dim result As New GeneralTransformGroup()
            result.Children.Add(MyBase.GetDesiredTransform(transform))
            ' For example, MousePosition (100, 50) with Offset (10, 5) shifts the preview by (90,
            ' 45), keeping the grabbed point under the cursor.
            result.Children.Add(New TranslateTransform(MousePosition.X - Offset.X, MousePosition.Y - Offset.Y))
            Return result
        End Function
    End Class
End Namespace
