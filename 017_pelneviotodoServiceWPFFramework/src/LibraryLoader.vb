' Content control that exposes a Library object and a LoadingTemplate as dependency properties and
' takes its appearance from a default style keyed on its own type.
Imports System.Windows
Imports System.Windows.Controls

Public Class LibraryLoader
    Inherits ContentControl

    Public Shared ReadOnly LibraryProperty As DependencyProperty =
        DependencyProperty.Register(
            "Library", GetType(Object), GetType(LibraryLoader), New PropertyMetadata(Nothing))

    ''' <summary>
    ''' The default is looked up in Application.Current's resources when the type first initializes.
    ''' That resource must already be loaded, or FindResource throws.
    ''' </summary>
    Public Shared ReadOnly LoadingTemplateProperty As DependencyProperty =
        DependencyProperty.Register(
            "LoadingTemplate", GetType(DataTemplate), GetType(LibraryLoader), New PropertyMetadata(Application.Current.FindResource("_DefaultLibraryLoaderTemplate")))


    Public Property Library As Object
        Get
            Return GetValue(LibraryProperty)
        End Get
        Set(ByVal value As Object)
            SetValue(LibraryProperty, value)
        End Set
    End Property

    Public Property LoadingTemplate As DataTemplate
        Get
            Return GetValue(LoadingTemplateProperty)
        End Get
        Set(ByVal value As DataTemplate)
            SetValue(LoadingTemplateProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Without this override the control would use the ContentControl default style rather than one
    ''' keyed on LibraryLoader.
    ''' </summary>
    Shared Sub New()

        DefaultStyleKeyProperty.OverrideMetadata(GetType(LibraryLoader), _
            New FrameworkPropertyMetadata(GetType(LibraryLoader)))
    End Sub
End Class
