Imports pelnevio.Common.WPFControls
Imports pelnevio.todoService.Common

''' <summary>
''' The icon of a tool (ToolDocker.xaml): galroZa's IconMD showing BoundTool.IconName, with the
''' tool's title as tool tip.
''' </summary>
Public Class ToolImage
    Inherits IconMD

    Public Shared ReadOnly BoundToolProperty As DependencyProperty =
        DependencyProperty.Register("BoundTool", GetType(ToolBase), GetType(ToolImage), New PropertyMetadata(Nothing, AddressOf OnBoundToolChanged))

    Public Property BoundTool As ToolBase
        Get
            Return DirectCast(GetValue(BoundToolProperty), ToolBase)
        End Get
        Set(value As ToolBase)
            SetValue(BoundToolProperty, value)
        End Set
    End Property

    Private Shared Sub OnBoundToolChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim tool = TryCast(e.NewValue, ToolBase)
        Icon.SetIconName(d, tool?.IconName)
        DirectCast(d, ToolImage).ToolTip = tool?.Title
    End Sub

End Class
