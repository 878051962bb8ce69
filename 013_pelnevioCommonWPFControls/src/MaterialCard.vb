' A headered content control with one extra flag, IsCollapsable, which defaults to False and has
' no change callback; the static constructor makes WPF apply the default style keyed to this type.
Imports System.Windows

Public Class MaterialCard
    Inherits Controls.HeaderedContentControl

    Public Property IsCollapsable As Boolean
        Get
            Return GetValue(IsCollapsableProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsCollapsableProperty, value)
        End Set
    End Property
    Public Shared ReadOnly IsCollapsableProperty As DependencyProperty = DependencyProperty.Register("IsCollapsable", GetType(Boolean), GetType(MaterialCard), New PropertyMetadata(False))

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(MaterialCard), New FrameworkPropertyMetadata(GetType(MaterialCard)))
    End Sub
End Class
