' Extends ContentControl with a loading state and four extra DataTemplates, all held as plain
' dependency properties. None of them has a change callback, so setting ContentLoadingState runs
' no code here. Choosing which template to render for a state is left to the default style found
' through this type's own style key, typically by triggers bound to ContentLoadingState. Callers
' therefore only need to set the state and supply templates; the order in which they are set does
' not matter.
Imports pelnevio.Common.Utilities
Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Control that has different states (Loading, Content, Errors, Empty)
''' Every state has a seperate content (derived from Control Content)
''' </summary>
Public Class LoadingContentControl
    Inherits ContentControl

    ''' <summary>
    ''' Registered without a changed or coerce callback, so the state can be bound or set from any
    ''' source and only the style reacts to it.
    ''' </summary>
    Public Shared ReadOnly ContentLoadingStateProperty As DependencyProperty =
        DependencyProperty.Register(
            name:="ContentLoadingState",
            propertyType:=GetType(ContentLoadingStates),
            ownerType:=GetType(LoadingContentControl),
            typeMetadata:=New PropertyMetadata(Nothing))

    ''' <summary>
    ''' The four templates all default to Nothing; a state whose template is left unset has no
    ''' template of its own, and the outcome depends on how the style handles a null template.
    ''' </summary>
    Public Shared ReadOnly LoadingContentTemplateProperty As DependencyProperty =
        DependencyProperty.Register(
            name:="LoadingContentTemplate",
            propertyType:=GetType(DataTemplate),
            ownerType:=GetType(LoadingContentControl),
            typeMetadata:=New PropertyMetadata(Nothing))

    Public Shared ReadOnly DelayedContentTemplateProperty As DependencyProperty =
        DependencyProperty.Register(
            name:="DelayedContentTemplate",
            propertyType:=GetType(DataTemplate),
            ownerType:=GetType(LoadingContentControl),
            typeMetadata:=New PropertyMetadata(Nothing))

    Public Shared ReadOnly FaultyContentTemplateProperty As DependencyProperty =
        DependencyProperty.Register(
            name:="FaultyContentTemplate",
            propertyType:=GetType(DataTemplate),
            ownerType:=GetType(LoadingContentControl),
            typeMetadata:=New PropertyMetadata(Nothing))

    Public Shared ReadOnly EmptyContentTemplateProperty As DependencyProperty =
        DependencyProperty.Register(
            name:="EmptyContentTemplate",
            propertyType:=GetType(DataTemplate),
            ownerType:=GetType(LoadingContentControl),
            typeMetadata:=New PropertyMetadata(Nothing))

    ''' <summary>
    ''' Runs once before the first instance is created and redirects default style lookup to
    ''' LoadingContentControl, so the theme style that maps states to templates is used instead of
    ''' ContentControl's.
    ''' </summary>
    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(
                forType:=GetType(LoadingContentControl),
                typeMetadata:=New FrameworkPropertyMetadata(GetType(LoadingContentControl)))
    End Sub

    Public Sub New()

    End Sub

    ''' <summary>
    ''' The getter converts the boxed Object from GetValue back to the enum implicitly; writes go
    ''' through SetValue, so bindings and triggers in the style see every change.
    ''' </summary>
    Public Property ContentLoadingState As ContentLoadingStates
        Get
            Return GetValue(ContentLoadingStateProperty)
        End Get
        Set(ByVal value As ContentLoadingStates)
            SetValue(ContentLoadingStateProperty, value)
        End Set
    End Property


    Public Property LoadingContentTemplate As DataTemplate
        Get
            Return GetValue(LoadingContentTemplateProperty)
        End Get
        Set(ByVal value As DataTemplate)
            SetValue(LoadingContentTemplateProperty, value)
        End Set
    End Property

    Public Property DelayedContentTemplate As DataTemplate
        Get
            Return GetValue(DelayedContentTemplateProperty)
        End Get
        Set(ByVal value As DataTemplate)
            SetValue(DelayedContentTemplateProperty, value)
        End Set
    End Property

    Public Property FaultyContentTemplate As DataTemplate
        Get
            Return GetValue(FaultyContentTemplateProperty)
        End Get
        Set(ByVal value As DataTemplate)
            SetValue(FaultyContentTemplateProperty, value)
        End Set
    End Property

    Public Property EmptyContentTemplate As DataTemplate
        Get
            Return GetValue(EmptyContentTemplateProperty)
        End Get
        Set(ByVal value As DataTemplate)
            SetValue(EmptyContentTemplateProperty, value)
        End Set
    End Property
End Class
