' ScrollBar subclass that adds four dependency properties (an items source, an item-click command,
' a source ItemsControl and an item template) and points its default style key at itself. The
' class has no logic beyond storing these values, so anything that uses them does so through
' bindings in its style or template.
Imports System.ComponentModel
Imports System.Windows.Input
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives

Public Class MaterialBackdropScrollBar
    Inherits ScrollBar

    ''' <summary>
    ''' Default Nothing; any IEnumerable is accepted, and no change callback runs when it is set.
    ''' </summary>
    Public Shared ReadOnly BackdropItemsSourceProperty As DependencyProperty =
        DependencyProperty.Register("BackdropItemsSource", GetType(IEnumerable), GetType(MaterialBackdropScrollBar), New PropertyMetadata(Nothing))
    Public Property BackdropItemsSource As IEnumerable
        Get
            ' GetValue returns Object; returning it as IEnumerable without a cast compiles only
            ' because Option Strict is off, so a wrong stored type fails at run time.
            Return GetValue(BackdropItemsSourceProperty)
        End Get
        Set(value As IEnumerable)
            SetValue(BackdropItemsSourceProperty, value)
        End Set
    End Property

    Public Shared ReadOnly BackdropItemClickCommandProperty As DependencyProperty =
        DependencyProperty.Register("BackdropItemClickCommand", GetType(ICommand), GetType(MaterialBackdropScrollBar), New PropertyMetadata(Nothing))
    Public Property BackdropItemClickCommand As ICommand
        Get
            Return GetValue(BackdropItemClickCommandProperty)
        End Get
        Set(value As ICommand)
            SetValue(BackdropItemClickCommandProperty, value)
        End Set
    End Property

    Public Shared ReadOnly SourceItemsControlProperty As DependencyProperty =
        DependencyProperty.Register("SourceItemsControl", GetType(ItemsControl), GetType(MaterialBackdropScrollBar), New PropertyMetadata(Nothing))
    Public Property SourceItemsControl As ItemsControl
        Get
            Return GetValue(SourceItemsControlProperty)
        End Get
        Set(value As ItemsControl)
            SetValue(SourceItemsControlProperty, value)
        End Set
    End Property

    Public Shared ReadOnly BackdropItemTemplateProperty As DependencyProperty =
        DependencyProperty.Register("BackdropItemTemplate", GetType(DataTemplate), GetType(MaterialBackdropScrollBar), New PropertyMetadata(Nothing))
    Public Property BackdropItemTemplate As DataTemplate
        Get
            Return GetValue(BackdropItemTemplateProperty)
        End Get
        Set(value As DataTemplate)
            SetValue(BackdropItemTemplateProperty, value)
        End Set
    End Property

    Shared Sub New()
        ' Overriding the default style key makes WPF look up the theme style keyed on this type
        ' instead of the plain ScrollBar style.
        DefaultStyleKeyProperty.OverrideMetadata(GetType(MaterialBackdropScrollBar), New FrameworkPropertyMetadata(GetType(MaterialBackdropScrollBar)))
    End Sub

End Class
