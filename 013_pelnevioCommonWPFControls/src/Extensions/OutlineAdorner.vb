Imports System.Windows
Imports System.Windows.Media

Namespace Extensions


Public Class OutlineAdorner
    Inherits DropAdorner

    Public Property DashStyle As DashStyle = DashStyles.Solid
    Public Property BorderBrush As Brush = Brushes.Black
    Public Property Thickness As Integer = 2

    Public Sub New(ByVal adornedElement As UIElement)
        MyBase.New(adornedElement)

    End Sub

    Protected Overrides Sub OnRender(drawingContext As DrawingContext)
        If AdornedElement IsNot Nothing Then
            ' Outline only, with no fill, so the content stays visible. Pen width is Thickness and
            ' the corner radii are 2.
            drawingContext.DrawRoundedRectangle(Nothing, New Pen(BorderBrush, Thickness) With {.DashStyle = DashStyle}, GetRect, 2, 2)
        End If
    End Sub
End Class
End Namespace
