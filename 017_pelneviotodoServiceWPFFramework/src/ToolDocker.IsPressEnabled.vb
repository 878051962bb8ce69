''' <summary>
''' IsPressEnabled, which ToolDocker.xaml binds.
''' </summary>
Partial Public Class ToolDocker

    Public Shared ReadOnly IsPressEnabledProperty As DependencyProperty =
        DependencyProperty.Register("IsPressEnabled", GetType(Boolean), GetType(ToolDocker), New PropertyMetadata(True))

    ''' <summary>
    ''' Whether the tool buttons can be pressed (shown); True by default.
    ''' </summary>
    Public Property IsPressEnabled As Boolean
        Get
            Return CBool(GetValue(IsPressEnabledProperty))
        End Get
        Set(value As Boolean)
            SetValue(IsPressEnabledProperty, value)
        End Set
    End Property

End Class
