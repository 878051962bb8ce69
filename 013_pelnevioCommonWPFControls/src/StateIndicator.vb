' ContentControl that adds a StateBrush dependency property and registers its own default style
' key so a theme style can draw the brush.
Imports System.Windows

Public Class StateIndicator
    Inherits System.Windows.Controls.ContentControl

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(StateIndicator), New FrameworkPropertyMetadata(GetType(StateIndicator)))
    End Sub

    Public Property StateBrush As Media.Brush
        Get
            Return GetValue(StateBrushProperty)
        End Get
        Set(value As Media.Brush)
            SetValue(StateBrushProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' The default black brush is one instance shared by every StateIndicator that doesn't set its
    ''' own.
    ''' </summary>
    Public Shared ReadOnly StateBrushProperty As DependencyProperty =
        DependencyProperty.Register("StateBrush", GetType(Media.Brush), GetType(StateIndicator), New PropertyMetadata(New Media.SolidColorBrush(Media.Colors.Black)))

End Class
