Imports System.Security.AccessControl
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

' ViewModelController.xaml als Interaktionslogik für ViewModelController.xaml
Partial Public Class ViewModelController
    Inherits UserControl

    ''' <summary>
    ''' InitializeComponent loads the XAML, whose root is named _This so bindings inside the control
    ''' can reach its own properties by element name.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' The header template defaults to Nothing, so the header shows no custom content until a
    ''' consumer assigns a DataTemplate.
    ''' </summary>
    Public Shared ReadOnly HeaderTemplateProperty As DependencyProperty = DependencyProperty.Register("HeaderTemplate", GetType(DataTemplate), GetType(ViewModelController),
                                        New PropertyMetadata(Nothing))

    ''' <summary>
    ''' Commands are typed as ICommand so a parent can bind any command, such as the viewer's close
    ''' and fullscreen commands, without this control knowing their parameter type.
    ''' </summary>
    Public Shared ReadOnly CloseViewCommandProperty As DependencyProperty = DependencyProperty.Register("CloseViewCommand", GetType(ICommand), GetType(ViewModelController),
                                        New PropertyMetadata(Nothing))
    ''' <summary>
    ''' Like the close command, this defaults to Nothing and stays so until a parent sets or binds a
    ''' command.
    ''' </summary>
    Public Shared ReadOnly FullscreenViewCommandProperty As DependencyProperty = DependencyProperty.Register("FullscreenViewCommand", GetType(ICommand), GetType(ViewModelController),
                                    New PropertyMetadata(Nothing))
    ''' <summary>
    ''' Leaving fullscreen uses its own property rather than reusing FullscreenViewCommand, so
    ''' entering and leaving fullscreen can be bound to two different commands.
    ''' </summary>
    Public Shared ReadOnly CloseFullscreenCommandProperty As DependencyProperty = DependencyProperty.Register("CloseFullscreenCommand", GetType(ICommand), GetType(ViewModelController),
                                                                                New PropertyMetadata(Nothing))

    ''' <summary>
    ''' The Show flags only hold state for the header's optional buttons; this class defines no
    ''' buttons or visibility logic itself, so templates must bind to them.
    ''' </summary>
    Public Shared ReadOnly ShowReloadButtonProperty As DependencyProperty = DependencyProperty.Register("ShowReloadButton", GetType(Boolean), GetType(ViewModelController),
                                        New PropertyMetadata(Nothing))

    ''' <summary>
    ''' Each Show flag is a separate dependency property, so a parent can toggle one header button
    ''' without touching the others.
    ''' </summary>
    Public Shared ReadOnly ShowCloseButtonProperty As DependencyProperty = DependencyProperty.Register("ShowCloseButton", GetType(Boolean), GetType(ViewModelController),
                                        New PropertyMetadata(Nothing))

    Public Shared ReadOnly ShowFullscreenButtonProperty As DependencyProperty = DependencyProperty.Register("ShowFullscreenButton", GetType(Boolean), GetType(ViewModelController),
                                        New PropertyMetadata(Nothing))

    Public Shared ReadOnly ShowCloseFullscreenButtonProperty As DependencyProperty = DependencyProperty.Register("ShowCloseFullscreenButton", GetType(Boolean), GetType(ViewModelController),
                                                                                      New PropertyMetadata(Nothing))


    ''' <summary>
    ''' These CLR wrappers only forward to GetValue and SetValue; WPF bindings, styles and XAML set
    ''' the dependency property directly, so any logic added inside an accessor would be skipped for
    ''' them.
    ''' </summary>
    Public Property HeaderTemplate As DataTemplate
        Get
            ' GetValue returns Object; the result reaches the caller as a DataTemplate through
            ' Visual Basic's implicit conversion.
            Return GetValue(HeaderTemplateProperty)
        End Get
        Set(ByVal value As DataTemplate)
            SetValue(HeaderTemplateProperty, value)
        End Set
    End Property

    Public Property CloseViewCommand As ICommand
        Get
            ' Yields Nothing when no command has been set or bound.
            Return GetValue(CloseViewCommandProperty)
        End Get
        Set(ByVal value As ICommand)
            ' Assigning in code replaces a one-way binding on this property, because a local value
            ' overwrites the binding expression.
            SetValue(CloseViewCommandProperty, value)
        End Set
    End Property

    Public Property FullscreenViewCommand As ICommand
        Get
            Return GetValue(FullscreenViewCommandProperty)
        End Get
        Set(ByVal value As ICommand)
            SetValue(FullscreenViewCommandProperty, value)
        End Set
    End Property

    Public Property CloseFullscreenCommand As ICommand
        Get
            ' Callers must check for Nothing before calling Execute, since no default command is
            ' supplied.
            Return GetValue(CloseFullscreenCommandProperty)
        End Get
        Set(ByVal value As ICommand)
            SetValue(CloseFullscreenCommandProperty, value)
        End Set
    End Property


    Public Property ShowReloadButton As Boolean
        Get
            ' If the stored Object is Nothing, Visual Basic's conversion to Boolean gives False,
            ' so an unset flag reads as False.
            Return GetValue(ShowReloadButtonProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(ShowReloadButtonProperty, value)
        End Set
    End Property

    Public Property ShowCloseButton As Boolean
        Get
            Return GetValue(ShowCloseButtonProperty)
        End Get
        Set(ByVal value As Boolean)
            ' SetValue boxes the Boolean and raises property-change notification, so templates
            ' bound to this flag update at once.
            SetValue(ShowCloseButtonProperty, value)
        End Set
    End Property


    Public Property ShowFullscreenButton As Boolean
        Get
            ' The same conversion from Object applies here, so a read never returns a non-Boolean
            ' value to the caller.
            Return GetValue(ShowFullscreenButtonProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(ShowFullscreenButtonProperty, value)
        End Set
    End Property

    Public Property ShowCloseFullscreenButton As Boolean
        Get
            Return GetValue(ShowCloseFullscreenButtonProperty)
        End Get
        Set(ByVal value As Boolean)
            ' Setting this flag changes only the stored state; whether a button appears depends on
            ' templates bound to it.
            SetValue(ShowCloseFullscreenButtonProperty, value)
        End Set
    End Property


End Class
