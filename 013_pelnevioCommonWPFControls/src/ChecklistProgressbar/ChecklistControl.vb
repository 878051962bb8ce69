' Declares a templated control that exposes a ChecklistItemCollection for its style to bind to;
' the static constructor makes WPF use the default style keyed to this type.
Imports System.Windows
Imports System.Windows.Controls

Namespace ChecklistProgressbar
Public Class ChecklistControl
    Inherits Control

    Public Property ChecklistItemsSource As ChecklistItemCollection
        Get
            Return GetValue(ChecklistItemsSourceProperty)
        End Get
        Set(value As ChecklistItemCollection)
            SetValue(ChecklistItemsSourceProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Has no change callback; setting the collection only stores it for template bindings.
    ''' </summary>
    Public Shared ReadOnly ChecklistItemsSourceProperty As DependencyProperty = _
        DependencyProperty.Register("ChecklistItemsSource", GetType(ChecklistItemCollection), _
        GetType(ChecklistControl), _
        New PropertyMetadata(Nothing))

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(ChecklistControl),
                                                 New FrameworkPropertyMetadata(GetType(ChecklistControl)))
    End Sub
End Class
End Namespace
