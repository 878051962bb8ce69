' Declares a lookless control whose appearance comes from a style keyed by its type. The code
' supplies only dependency properties for orientation, the item source, a begin and end date, and
' an item template or template selector. No arrangement or date scaling is computed here. These
' properties hold values for the style's template and bindings to use, with no change callbacks,
' coercion or validation.
Imports System.Windows
Imports System.Windows.Controls
Imports GalaSoft.MvvmLight.Command

''' <summary>
''' Creates a horizontal or vertical timeline with items arranged along the axis, scaled according to the DateTime property
''' </summary>
Public Class TimelineItemsControl
    Inherits Control

    Shared Sub New()
        ' Overriding the default style key makes WPF look up the theme style keyed by
        ' TimelineItemsControl instead of falling back to the base Control style.
        DefaultStyleKeyProperty.OverrideMetadata(GetType(TimelineItemsControl), New FrameworkPropertyMetadata(GetType(TimelineItemsControl)))

    End Sub

    ''' <summary>
    ''' Defaults to Horizontal. The value is only stored, so switching it depends on the template
    ''' responding to it.
    ''' </summary>
    Public Shared ReadOnly OrientationProperty As DependencyProperty = DependencyProperty.Register(NameOf(Orientation),
                                                                                              GetType(Orientation),
                                                                                              GetType(TimelineItemsControl),
                                                                                              New PropertyMetadata(Orientation.Horizontal))
    Property Orientation As Orientation
        Get
            ' GetValue returns Object, and the return converts it implicitly to the property type,
            ' which VB allows only with Option Strict off.
            Return GetValue(OrientationProperty)
        End Get
        Set(value As Orientation)
            SetValue(OrientationProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Typed as non-generic IEnumerable so any collection can be bound; nothing in this class
    ''' enumerates it.
    ''' </summary>
    Public Shared ReadOnly ItemsSourceProperty As DependencyProperty = DependencyProperty.Register(NameOf(ItemsSource),
                                                                                                   GetType(System.Collections.IEnumerable),
                                                                                                   GetType(TimelineItemsControl),
                                                                                                   New PropertyMetadata(Nothing))
    Property ItemsSource As System.Collections.IEnumerable
        Get
            Return GetValue(ItemsSourceProperty)
        End Get
        Set(value As System.Collections.IEnumerable)
            SetValue(ItemsSourceProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Nothing here orders the two dates or rejects a range whose end comes before its begin.
    ''' </summary>
    Public Shared ReadOnly EndDateProperty As DependencyProperty = DependencyProperty.Register(NameOf(EndDate),
                                                                                              GetType(DateTime),
                                                                                              GetType(TimelineItemsControl),
                                                                                              New PropertyMetadata(Nothing))
    ' Using a DependencyProperty as the backing store for EndDate.  This enables animation, styling, binding, etc...
    Property EndDate As DateTime
        Get
            Return GetValue(EndDateProperty)
        End Get
        Set(value As DateTime)
            ' Bindings and animations set the value through SetValue without calling this setter,
            ' so validation placed here would be skipped.
            SetValue(EndDateProperty, value)
        End Set
    End Property

    Public Shared ReadOnly BeginDateProperty As DependencyProperty = DependencyProperty.Register(NameOf(BeginDate),
                                                                                              GetType(DateTime),
                                                                                              GetType(TimelineItemsControl),
                                                                                              New PropertyMetadata(Nothing))
    ' Using a DependencyProperty as the backing store for BeginDate.  This enables animation, styling, binding, etc...
    Property BeginDate As DateTime
        Get
            Return GetValue(BeginDateProperty)
        End Get
        Set(value As DateTime)
            SetValue(BeginDateProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ItemTemplateProperty As DependencyProperty = DependencyProperty.Register(NameOf(ItemTemplate),
                                                                                              GetType(DataTemplate),
                                                                                              GetType(TimelineItemsControl),
                                                                                              New PropertyMetadata(Nothing))
    Property ItemTemplate As DataTemplate
        Get
            Return GetValue(ItemTemplateProperty)
        End Get
        Set(value As DataTemplate)
            SetValue(ItemTemplateProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Template and selector are stored side by side; this class neither chooses between them nor
    ''' rejects both being set.
    ''' </summary>
    Public Shared ReadOnly ItemTemplateSelectorProperty As DependencyProperty = DependencyProperty.Register(NameOf(ItemTemplateSelector),
                                                                                              GetType(DataTemplateSelector),
                                                                                              GetType(TimelineItemsControl),
                                                                                              New PropertyMetadata(Nothing))
    Property ItemTemplateSelector As DataTemplateSelector
        Get
            Return GetValue(ItemTemplateSelectorProperty)
        End Get
        Set(value As DataTemplateSelector)
            SetValue(ItemTemplateSelectorProperty, value)
        End Set
    End Property

End Class
