' Backs a XAML user control that pairs a rich text editor with a custom format bar.
' MaterialRichTextEditor exposes Text, ShowFormatBar and TextFormatter as dependency properties
' that XAML bindings can target, with the bar shown by default and RTF as the default format.
' RTFFormatBar implements the Xceed toolkit's format bar interface and receives the RichTextBox it
' acts on through Target.
Imports System.Windows
Imports System.Windows.Controls
Imports Xceed.Wpf.Toolkit
Imports Xceed.Wpf.Toolkit.Core.Converters
Imports Xceed.Wpf.Toolkit.Core.Utilities

Public Class MaterialRichTextEditor
    Public Shared ReadOnly TextProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(Text), GetType(String), GetType(MaterialRichTextEditor), New PropertyMetadata(Nothing))
    Public Shared ReadOnly ShowFormatBarProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(ShowFormatBar), GetType(Boolean), GetType(MaterialRichTextEditor), New PropertyMetadata(True))
    ''' <summary>
    ''' The default formatter is created once, when the type initializes, and as a metadata default
    ''' it is the same RtfFormatter instance for every editor that does not set its own.
    ''' </summary>
    Public Shared ReadOnly TextFormatterProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(TextFormatter), GetType(ITextFormatter), GetType(MaterialRichTextEditor), New PropertyMetadata(New RtfFormatter()))

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Property Text As String
        Get
            Return GetValue(TextProperty)
        End Get
        Set(value As String)
            SetValue(TextProperty, value)
        End Set
    End Property


    Public Property ShowFormatBar As Boolean
        Get
            Return GetValue(ShowFormatBarProperty)
        End Get
        Set(value As Boolean)
            SetValue(ShowFormatBarProperty, value)
        End Set
    End Property

    Public Property TextFormatter As ITextFormatter
        Get
            Return GetValue(TextFormatterProperty)
        End Get
        Set(value As ITextFormatter)
            SetValue(TextFormatterProperty, value)
        End Set
    End Property
End Class

Public Class RTFFormatBar
    Inherits UserControl
    Implements IRichTextBoxFormatBar

    Public Shared ReadOnly TargetProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(Target), GetType(System.Windows.Controls.RichTextBox), GetType(RTFFormatBar), New PropertyMetadata(Nothing))

    ' Methods
    Public Sub New()
        Me.InitializeComponent()
    End Sub

    ''' <summary>
    ''' Left empty, so a refresh request from the toolkit changes nothing in this bar.
    ''' </summary>
    Public Sub Update() Implements IRichTextBoxFormatBar.Update
    End Sub

    ' Properties
    Public ReadOnly Property PreventDisplayFadeOut As Boolean Implements IRichTextBoxFormatBar.PreventDisplayFadeOut
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Stored as a dependency property so the bar's own markup can bind its buttons to the
    ''' RichTextBox the toolkit assigns.
    ''' </summary>
    Public Property Target As System.Windows.Controls.RichTextBox Implements IRichTextBoxFormatBar.Target
        Get
            Return CType(Me.GetValue(TargetProperty), System.Windows.Controls.RichTextBox)
        End Get
        Set(ByVal value As System.Windows.Controls.RichTextBox)
            Me.SetValue(TargetProperty, value)
        End Set
    End Property
End Class
