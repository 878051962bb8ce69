' AsyncValueBusyPanel is a content control that carries an AsyncValueBase through a bindable
' AsyncValue dependency property. Its static constructor makes WPF look up the default style by
' this type, so the theme style supplies the template that reacts to that value.
Imports System.Windows
Imports System.Windows.Controls
Imports pelnevio.Common.Utilities

Public Class AsyncValueBusyPanel
    Inherits System.Windows.Controls.ContentControl

    ''' <summary>
    ''' The default is Nothing, so the control has no value until a binding or setter supplies one.
    ''' </summary>
    Public Shared ReadOnly AsyncValueProperty As DependencyProperty = DependencyProperty.Register("AsyncValue", GetType(AsyncValueBase), GetType(AsyncValueBusyPanel), New PropertyMetadata(Nothing))
    Public Property AsyncValue As AsyncValueBase
        Get
            Return DirectCast(GetValue(AsyncValueProperty), AsyncValueBase)
        End Get
        Set(value As AsyncValueBase)
            SetValue(AsyncValueProperty, value)
        End Set
    End Property

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(AsyncValueBusyPanel), New FrameworkPropertyMetadata(GetType(AsyncValueBusyPanel)))
    End Sub
End Class
