' Registers two dependency properties, a data template and a button style, with wrappers that read
' and write them through GetValue and SetValue; the class adds no other logic.
Imports System.Windows
Imports Xceed.Wpf.DataGrid

Public Class GenericCustomerItemEditor

    ''' <summary>
    ''' Defaults to Nothing until a caller or binding sets it.
    ''' </summary>
    Public Shared ReadOnly EditorTemplateProperty As DependencyProperty =
        DependencyProperty.Register(
            "EditorTemplate", GetType(DataTemplate), GetType(GenericCustomerItemEditor), New PropertyMetadata(Nothing))

    Public Shared ReadOnly ButtonStyleProperty As DependencyProperty =
        DependencyProperty.Register(
            "ButtonStyle", GetType(Style), GetType(GenericCustomerItemEditor), New PropertyMetadata(Nothing))


    ''' <summary>
    ''' Bindings and XAML set the value directly and skip these accessors, so they must only forward
    ''' to GetValue and SetValue.
    ''' </summary>
    Public Property EditorTemplate As DataTemplate
        Get
            Return GetValue(EditorTemplateProperty)
        End Get
        Set(ByVal value As DataTemplate)
            SetValue(EditorTemplateProperty, value)
        End Set
    End Property

    Public Property ButtonStyle As Style
        Get
            Return GetValue(ButtonStyleProperty)
        End Get
        Set(ByVal value As Style)
            SetValue(ButtonStyleProperty, value)
        End Set
    End Property


End Class
