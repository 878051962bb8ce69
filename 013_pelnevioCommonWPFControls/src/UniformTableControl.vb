Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Presents a uniform table of UI elements formed from ItemsSource items.
''' </summary>
''' <remarks>
''' The layout needed us to change the ItemsPresenter here. Otherwise WPF would present it inside a content presenter, which I don't think we need.
''' 
''' Essentially, we want to control both the ItemsPresenter and the ItemsPanel (the panel needs to be applied to the Presenter) 
''' </remarks>
Public Class UniformTableControl
    Inherits ItemsControl

    Public Property ColumnTitles As IList
        Get
            ' The registered type limits the stored value to an IList or Nothing, so this cast
            ' cannot fail; the same holds for the template getters below.
            Return CType(GetValue(ColumnTitlesProperty), IList)
        End Get
        Set(value As IList)
            SetValue(ColumnTitlesProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Defaults to Nothing rather than an empty list, as does RowTitles, so a style reading
    ''' them has to allow for no titles.
    ''' </summary>
    Public Shared ReadOnly ColumnTitlesProperty As DependencyProperty = DependencyProperty.Register("ColumnTitles", GetType(IList), GetType(UniformTableControl), New PropertyMetadata(Nothing))

    Public Property RowTitles As IList
        Get
            Return CType(GetValue(RowTitlesProperty), IList)
        End Get
        Set(value As IList)
            SetValue(RowTitlesProperty, value)
        End Set
    End Property
    Public Shared ReadOnly RowTitlesProperty As DependencyProperty = DependencyProperty.Register("RowTitles", GetType(IList), GetType(UniformTableControl), New PropertyMetadata(Nothing))

    ''' <summary>
    ''' Typed as Object, so any content or element can be placed here.
    ''' </summary>
    Public Property MenuContent As Object
        Get
            Return GetValue(MenuContentProperty)
        End Get
        Set(value As Object)
            SetValue(MenuContentProperty, value)
        End Set
    End Property
    Public Shared ReadOnly MenuContentProperty As DependencyProperty = DependencyProperty.Register("MenuContent", GetType(Object), GetType(UniformTableControl), New PropertyMetadata(Nothing))

    Public Property ColumnTitleTemplate As DataTemplate
        Get
            Return CType(GetValue(ColumnTitleTemplateProperty), DataTemplate)
        End Get
        Set(value As DataTemplate)
            SetValue(ColumnTitleTemplateProperty, value)
        End Set
    End Property
    Public Shared ReadOnly ColumnTitleTemplateProperty As DependencyProperty = DependencyProperty.Register("ColumnTitleTemplate", GetType(DataTemplate), GetType(UniformTableControl), New PropertyMetadata(Nothing))

    Public Property RowTitleTemplate As DataTemplate
        Get
            Return CType(GetValue(RowTitleTemplateProperty), DataTemplate)
        End Get
        Set(value As DataTemplate)
            SetValue(RowTitleTemplateProperty, value)
        End Set
    End Property
    Public Shared ReadOnly RowTitleTemplateProperty As DependencyProperty = DependencyProperty.Register("RowTitleTemplate", GetType(DataTemplate), GetType(UniformTableControl), New PropertyMetadata(Nothing))

    ''' <summary>
    ''' Keyed to this type so the theme style supplies the ItemsPresenter and ItemsPanel
    ''' described above.
    ''' </summary>
    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(UniformTableControl), New FrameworkPropertyMetadata(GetType(UniformTableControl)))
    End Sub
End Class
