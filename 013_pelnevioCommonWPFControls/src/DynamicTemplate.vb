' A template rule that matches items by runtime type against the bindable ItemType property, and
' whose XAML element content becomes MyTemplate.
Imports System.Windows
Imports System.Windows.Markup

<ContentProperty("MyTemplate")>
Public Class DynamicTemplate
    Inherits DynamicTemplateBase(Of Object)

    Public Shared ReadOnly ItemTypeProperty As DependencyProperty = DependencyProperty.Register("ItemType", GetType(Type), GetType(DynamicTemplate))
    Public Property ItemType() As Type
        Get
            Return DirectCast(GetValue(ItemTypeProperty), Type)
        End Get
        Set(value As Type)
            SetValue(ItemTypeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' An exact type gives a direct match, and an assignable base class or interface gives a
    ''' secondary one, so ItemType Object against a String item is secondary. A null item makes
    ''' GetType throw, which is caught and reported as no match.
    ''' </summary>
    Public Shared Function GetTypeMatch(testType As Type, item As Object) As Matches
        Try
            If testType Is Nothing Then Return Matches.NotMatching
            If testType Is item.GetType Then Return Matches.DirectlyMatching
            If testType.IsInstanceOfType(item) Then Return Matches.SecondaryMatching
            Return Matches.NotMatching
        Catch ex As Exception
            Return Matches.NotMatching
        End Try
    End Function

    Protected Overrides Function _MatchItem(item As Object, container As DependencyObject, selectorContext As Object) As Matches
        Return GetTypeMatch(ItemType, item)
    End Function
End Class
