' Code-behind of a message-composition control that declares dependency properties for topic and
' body text, a send command, a reader flag, header and footer templates and a send-button style.
' Each one is wrapped by a CLR property that only calls GetValue or SetValue, and all are
' registered with a default of Nothing. Apart from InitializeComponent in the constructor there is
' no logic here.
Imports System.Windows
Imports System.Windows.Input

''' <summary>
''' Interaktionslogik für MessageForm.xaml
''' </summary>
Public Class MessageForm

    ''' <summary>
    ''' Declared without an As clause, so the field's declared type is Object even though it holds
    ''' the registered DependencyProperty; the same applies to the other property fields below.
    ''' </summary>
    Public Shared ReadOnly IsReaderProperty =
        DependencyProperty.Register("IsReader", GetType(Boolean), GetType(MessageForm), New PropertyMetadata(Nothing))

    Public Property IsReader() As Boolean
        Get
            ' CBool converts the stored value to the Boolean the wrapper promises.
            Return CBool(GetValue(IsReaderProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsReaderProperty, value)
        End Set
    End Property

    Public Shared ReadOnly SendCommandProperty =
        DependencyProperty.Register("SendCommand", GetType(ICommand), GetType(MessageForm), New PropertyMetadata(Nothing))


    ''' <summary>
    ''' This code never executes the command; whatever binds it decides when to run it.
    ''' </summary>
    Public Property SendCommand() As ICommand
        Get
            Return CType(GetValue(SendCommandProperty), ICommand)
        End Get
        Set(ByVal value As ICommand)
            SetValue(SendCommandProperty, value)
        End Set
    End Property

    Public Shared ReadOnly BodyTextProperty =
        DependencyProperty.Register("BodyText", GetType(String), GetType(MessageForm), New PropertyMetadata(Nothing))

    Public Property BodyText() As String
        Get
            Return CStr(GetValue(BodyTextProperty))
        End Get
        Set(ByVal value As String)
            SetValue(BodyTextProperty, value)
        End Set
    End Property

    Public Shared ReadOnly TopicTextProperty =
        DependencyProperty.Register("TopicText", GetType(String), GetType(MessageForm), New PropertyMetadata(Nothing))

    Public Property TopicText() As String
        Get
            Return CStr(GetValue(TopicTextProperty))
        End Get
        Set(ByVal value As String)
            SetValue(TopicTextProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Header and footer are DataTemplates, so a caller supplies how those regions look rather than
    ''' fixed content.
    ''' </summary>
    Public Shared ReadOnly HeaderTemplateProperty =
        DependencyProperty.Register("HeaderTemplate", GetType(DataTemplate), GetType(MessageForm), New PropertyMetadata(Nothing))

    Public Property HeaderTemplate() As DataTemplate
        Get
            Return GetValue(HeaderTemplateProperty)
        End Get
        Set(ByVal value As DataTemplate)
            SetValue(HeaderTemplateProperty, value)
        End Set
    End Property

    Public Shared ReadOnly FooterTemplateProperty =
        DependencyProperty.Register("FooterTemplate", GetType(DataTemplate), GetType(MessageForm), New PropertyMetadata(Nothing))

    Public Property FooterTemplate() As DataTemplate
        Get
            Return GetValue(FooterTemplateProperty)
        End Get
        Set(ByVal value As DataTemplate)
            SetValue(FooterTemplateProperty, value)
        End Set
    End Property

    Public Shared ReadOnly SendButtonStyleProperty =
        DependencyProperty.Register("SendButtonStyle", GetType(Style), GetType(MessageForm), New PropertyMetadata(Nothing))

    Public Property SendButtonStyle() As Style
        Get
            Return GetValue(SendButtonStyleProperty)
        End Get
        Set(ByVal value As Style)
            SetValue(SendButtonStyleProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' InitializeComponent loads the XAML and must run before any named element is used.
    ''' </summary>
    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

End Class
