''' <summary>
''' The property groups of an object (GridPropertyView.xaml): an items control whose items are
''' groups (ItemTemplate) and whose groups show their properties with ItmTemplate.
''' </summary>
Public Class PropertyGroupView
    Inherits ItemsControl

    Public Shared ReadOnly ItmTemplateProperty As DependencyProperty =
        DependencyProperty.Register("ItmTemplate", GetType(DataTemplate), GetType(PropertyGroupView), New PropertyMetadata(Nothing))

    ''' <summary>
    ''' Template of one property inside a group.
    ''' </summary>
    Public Property ItmTemplate As DataTemplate
        Get
            Return DirectCast(GetValue(ItmTemplateProperty), DataTemplate)
        End Get
        Set(value As DataTemplate)
            SetValue(ItmTemplateProperty, value)
        End Set
    End Property

End Class
