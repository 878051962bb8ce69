' A user control whose code-behind only registers six dependency properties and wraps each in a
' CLR property that reads through GetValue and writes through SetValue. The properties are a
' label, a description, edit and delete commands, a button style and a hover brush. Bindings,
' styles and triggers write through the property system directly and skip the wrappers, so the
' wrappers must stay pure pass-throughs. InitializeComponent in the constructor loads the
' companion XAML.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media

Public Class EditableItemControl

#Region "Dependency Properties"
    ''' <summary>
    ''' Typed Object rather than String, so a label can be plain text or any other value; defaults
    ''' to Nothing.
    ''' </summary>
    Public Shared ReadOnly LabelProperty As DependencyProperty = _
    DependencyProperty.Register("Label", _
                                GetType(Object), _
                                GetType(EditableItemControl), _
                                New PropertyMetadata(Nothing))


    Public Shared ReadOnly DescriptionProperty As DependencyProperty = _
    DependencyProperty.Register("Description", _
                                GetType(String), _
                                GetType(EditableItemControl), _
                                New PropertyMetadata(Nothing))

    ''' <summary>
    ''' No command is invoked here; whatever consumes EditCommand and DeleteCommand decides how a
    ''' Nothing command is handled.
    ''' </summary>
    Public Shared ReadOnly EditCommandProperty As DependencyProperty = _
    DependencyProperty.Register("EditCommand", _
                                GetType(ICommand), _
                                GetType(EditableItemControl), _
                                New PropertyMetadata(Nothing))


    Public Shared ReadOnly DeleteCommandProperty As DependencyProperty = _
    DependencyProperty.Register("DeleteCommand", _
                                GetType(ICommand), _
                                GetType(EditableItemControl), _
                                New PropertyMetadata(Nothing))

    Public Shared ReadOnly ButtonStyleProperty As DependencyProperty = _
    DependencyProperty.Register("ButtonStyle", _
                                GetType(Style), _
                                GetType(EditableItemControl), _
                                New PropertyMetadata(Nothing))


    ''' <summary>
    ''' The default brush has alpha 0 (ARGB 0,0,0,0), so it is fully transparent until a caller
    ''' supplies a brush. The one instance in the metadata is the default for every control
    ''' instance.
    ''' </summary>
    Public Shared ReadOnly HoverBackgroundProperty As DependencyProperty = _
    DependencyProperty.Register("HoverBackground", _
                                GetType(Brush), _
                                GetType(EditableItemControl), _
                                New PropertyMetadata(New SolidColorBrush(Color.FromArgb(0, 0, 0, 0))))


#End Region

#Region "ICP"

    ''' <summary>
    ''' InitializeComponent must run before anything touches elements declared in the XAML, because
    ''' those elements exist only after it returns.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    End Sub

#End Region

#Region "Properties"

    Public Property Label As Object
        Get
            Return GetValue(LabelProperty)
        End Get
        Set(value As Object)
            SetValue(LabelProperty, value)

        End Set
    End Property

    Public Property Description As String
        Get
            ' GetValue returns Object; the wrapper hands it back as String, which holds because
            ' the property is registered with type String.
            Return GetValue(DescriptionProperty)
        End Get
        Set(value As String)
            SetValue(DescriptionProperty, value)

        End Set
    End Property

    Public Property EditCommand As ICommand
        Get
            Return GetValue(EditCommandProperty)
        End Get
        Set(value As ICommand)
            SetValue(EditCommandProperty, value)

        End Set
    End Property

    Public Property DeleteCommand As ICommand
        Get
            Return GetValue(DeleteCommandProperty)
        End Get
        Set(value As ICommand)
            SetValue(DeleteCommandProperty, value)

        End Set
    End Property

    ''' <summary>
    ''' Style for the 'change' and 'delete' buttons 
    ''' </summary>
    ''' <returns></returns>
    Public Property ButtonStyle As Style
        Get
            Return GetValue(ButtonStyleProperty)
        End Get
        Set(value As Style)
            SetValue(ButtonStyleProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Reads the brush from the property system, so it yields the transparent default until a value
    ''' is set.
    ''' </summary>
    Public Property HoverBackground As Brush
        Get
            Return GetValue(HoverBackgroundProperty)
        End Get
        Set(value As Brush)
            SetValue(HoverBackgroundProperty, value)
        End Set
    End Property

#End Region

End Class
