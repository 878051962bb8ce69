' Provides a headered content control with two extra slots, an overlay for the header and a
' footer. Each slot is offered the same three ways WPF offers Header: as content, as a
' DataTemplate and as a DataTemplateSelector. The static constructor points the default style key
' at this type, so a style keyed to MaterialPresenter in the theme resources becomes its default
' look. The class holds no logic of its own; every public property wraps a dependency property, so
' bindings, styles and animations work on all of them.
Imports System.Windows
Imports System.Windows.Controls

Public Class MaterialPresenter
    Inherits HeaderedContentControl

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(MaterialPresenter),
        New FrameworkPropertyMetadata(GetType(MaterialPresenter)))
    End Sub

    Private Sub Test()

    End Sub

    ''' <summary>
    ''' The overlay content, its template and its selector all default to Nothing, so the overlay
    ''' slot is empty until one is set.
    ''' </summary>
    Public Shared ReadOnly HeaderOverlayProperty As DependencyProperty =
        DependencyProperty.Register(
        "HeaderOverlay",
        GetType(Object),
        GetType(MaterialPresenter),
        New PropertyMetadata(Nothing))

    Public Shared ReadOnly HeaderOverlayTemplateProperty As DependencyProperty =
    DependencyProperty.Register(
        "HeaderOverlayTemplate",
        GetType(DataTemplate),
        GetType(MaterialPresenter),
        New PropertyMetadata(Nothing))

    Public Shared ReadOnly HeaderOverlayTemplateSelectorProperty As DependencyProperty =
    DependencyProperty.Register(
        "HeaderOverlayTemplateSelector",
        GetType(DataTemplateSelector),
        GetType(MaterialPresenter),
        New PropertyMetadata(Nothing))

    ''' <summary>
    ''' The footer content, template and selector likewise default to Nothing.
    ''' </summary>
    Public Shared ReadOnly FooterProperty As DependencyProperty =
    DependencyProperty.Register(
        "Footer",
        GetType(Object),
        GetType(MaterialPresenter),
        New PropertyMetadata(Nothing))

    Public Shared ReadOnly FooterTemplateProperty As DependencyProperty =
    DependencyProperty.Register(
        "FooterTemplate",
        GetType(DataTemplate),
        GetType(MaterialPresenter),
        New PropertyMetadata(Nothing))

    Public Shared ReadOnly FooterTemplateSelectorProperty As DependencyProperty =
    DependencyProperty.Register(
        "FooterTemplateSelector",
        GetType(DataTemplateSelector),
        GetType(MaterialPresenter),
        New PropertyMetadata(Nothing))

    ''' <summary>
    ''' Nothing in this class reads this flag; its effect depends on how the control's style uses
    ''' it.
    ''' </summary>
    Public Shared ReadOnly DisableOverlaySpacingProperty As DependencyProperty =
    DependencyProperty.Register(
        "DisableOverlaySpacing",
        GetType(Boolean),
        GetType(MaterialPresenter),
        New PropertyMetadata(Nothing))
    ''' <summary>
    ''' The wrappers only call GetValue and SetValue. XAML and bindings set the dependency
    ''' properties directly, so any logic added to these accessors would be bypassed.
    ''' </summary>
    Public Property HeaderOverlay As Object
        Get
            Return GetValue(HeaderOverlayProperty)
        End Get
        Set(value As Object)
            SetValue(HeaderOverlayProperty, value)
        End Set
    End Property
    Public Property HeaderOverlayTemplate As DataTemplate
        Get
            Return GetValue(HeaderOverlayTemplateProperty)
        End Get
        Set(value As DataTemplate)
            SetValue(HeaderOverlayTemplateProperty, value)
        End Set
    End Property

    Public Property HeaderOverlayTemplateSelector As DataTemplateSelector
        Get
            Return GetValue(HeaderOverlayTemplateSelectorProperty)
        End Get
        Set(value As DataTemplateSelector)
            SetValue(HeaderOverlayTemplateSelectorProperty, value)
        End Set
    End Property
    Public Property Footer As Object
        Get
            Return GetValue(FooterProperty)
        End Get
        Set(value As Object)
            SetValue(FooterProperty, value)
        End Set
    End Property
    Public Property FooterTemplate As DataTemplate
        Get
            Return GetValue(FooterTemplateProperty)
        End Get
        Set(value As DataTemplate)
            SetValue(FooterTemplateProperty, value)
        End Set
    End Property

    Public Property FooterTemplateSelector As DataTemplateSelector
        Get
            Return GetValue(FooterTemplateSelectorProperty)
        End Get
        Set(value As DataTemplateSelector)
            SetValue(FooterTemplateSelectorProperty, value)
        End Set
    End Property
    Public Property DisableOverlaySpacing As Boolean
        Get
            Return GetValue(DisableOverlaySpacingProperty)
        End Get
        Set(value As Boolean)
            SetValue(DisableOverlaySpacingProperty, value)
        End Set
    End Property
End Class
