Imports System.Windows

Partial Public Class ToolWidget

#Region "Dependency Properties"

#Region "HeaderBrush DependencyProperty"

    ''' <summary>
    ''' HeaderBrush Dependency Property
    ''' </summary>
    Public Shared ReadOnly HeaderBrushProperty As DependencyProperty =
        DependencyProperty.Register("HeaderBrush", GetType(Media.Brush), GetType(ToolWidget),
                                    New PropertyMetadata(Nothing))

    ''' <summary>
    ''' Gets or sets the HeaderBrush property.
    ''' </summary>
    Public Property HeaderBrush() As Media.Brush
        Get
            ' The default is Nothing, so there is no brush until one is assigned.
            Return DirectCast(Me.GetValue(HeaderBrushProperty), Media.Brush)
        End Get
        Set(ByVal value As Media.Brush)
            Me.SetValue(HeaderBrushProperty, value)
        End Set
    End Property

#End Region 'HeaderBrush Dependency Property

#Region "CornerRadius DependencyProperty"

    ''' <summary>
    ''' CornerRadius Dependency Property
    ''' </summary>
    Public Shared ReadOnly CornerRadiusProperty As DependencyProperty =
        DependencyProperty.Register("CornerRadius", GetType(CornerRadius), GetType(ToolWidget),
                                    New PropertyMetadata(Nothing))

    ''' <summary>
    ''' Gets or sets the CornerRadius property.
    ''' </summary>
    Public Property CornerRadius() As CornerRadius
        Get
            Return DirectCast(Me.GetValue(CornerRadiusProperty), CornerRadius)
        End Get
        Set(ByVal value As CornerRadius)
            Me.SetValue(CornerRadiusProperty, value)
        End Set
    End Property

#End Region 'CornerRadius Dependency Property

#End Region 'Dependency Properties

    ''' <summary>
    ''' InitializeComponent builds the outer, header and content grids declared in XAML. Named
    ''' elements exist only after this call.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub
End Class
