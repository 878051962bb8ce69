Imports System.ComponentModel
Imports System.Windows.Threading
Imports Xceed.Wpf.Toolkit
Imports System.Windows

Partial Public Class AttachmentView
    ''' <summary>
    ''' InitializeComponent loads the XAML-defined content and must run before anything in the
    ''' constructor touches named elements from that markup.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' These wrappers only forward to the dependency properties. Bindings and XAML set those
    ''' directly, so logic added to a setter would be skipped.
    ''' </summary>
    Public Property FullFilePath As String
        Get
            ' CStr keeps an unset value as Nothing.
            Return CStr(Me.GetValue(FullFilePathProperty))
        End Get
        Set(value As String)
            SetValue(FullFilePathProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Empty PropertyMetadata gives a default of Nothing and registers no change callback, so
    ''' setting the path triggers nothing here by itself.
    ''' </summary>
    Public Shared ReadOnly FullFilePathProperty As DependencyProperty = _
       DependencyProperty.Register("FullFilePath", GetType(String), GetType(AttachmentView), New PropertyMetadata())

    Public Property ToolTipContentTemplate As DataTemplate
        Get
            ' GetValue returns Object; the implicit conversion to DataTemplate cannot fail because
            ' SetValue rejects values not of the registered DataTemplate type.
            Return GetValue(ToolTipContentTemplateProperty)
        End Get
        Set(value As DataTemplate)
            SetValue(ToolTipContentTemplateProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The default of Nothing means no tooltip template applies until one is set.
    ''' </summary>
    Public Shared ReadOnly ToolTipContentTemplateProperty As DependencyProperty = DependencyProperty.Register("ToolTipContentTemplate", GetType(DataTemplate), GetType(AttachmentView), New PropertyMetadata(Nothing))

    Public Property DropDownContentTemplate As DataTemplate
        Get
            ' Same conversion reasoning as the tooltip getter applies here.
            Return GetValue(DropDownContentTemplateProperty)
        End Get
        Set(value As DataTemplate)
            SetValue(DropDownContentTemplateProperty, value)
        End Set
    End Property

    Public Shared ReadOnly DropDownContentTemplateProperty As DependencyProperty = DependencyProperty.Register("DropDownContentTemplate", GetType(DataTemplate), GetType(AttachmentView), New PropertyMetadata(Nothing))

    Public Property DropDownContent As Object
        Get
            Return GetValue(DropDownContentProperty)

        End Get
        Set(value As Object)
            SetValue(DropDownContentProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Registering the type as Object lets SetValue accept any value, including Nothing, so no type
    ''' check narrows what DropDownContent holds.
    ''' </summary>
    Public Shared ReadOnly DropDownContentProperty As DependencyProperty = DependencyProperty.Register("DropDownContent", GetType(Object), GetType(AttachmentView), New PropertyMetadata(Nothing))

End Class
