''' <summary>
''' Picks item templates: a SmartSearchField item gets SearchBoxTemplate, any other non-null item
''' gets NormalItemTemplate, and a null item gets no template.
''' </summary>
Public Class SmartSearchItemTemplateSelector
    Inherits DataTemplateSelector


    Friend Property NormalItemTemplate As DataTemplate

    Friend Property SearchBoxTemplate As DataTemplate


    Public Overrides Function SelectTemplate(item As Object, container As DependencyObject) As DataTemplate
        If item Is Nothing Then Return Nothing

        If TypeOf item Is SmartSearchField Then
            Return SearchBoxTemplate
        Else
            Return NormalItemTemplate
        End If
    End Function
End Class
