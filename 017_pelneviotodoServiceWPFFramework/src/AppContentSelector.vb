Imports System.Windows
Imports pelnevio.Common.WPFControls

''' <summary>
''' Returns the shared OverrideAppTemplate for every item whenever it is set; otherwise the base
''' selector chooses the template as usual.
''' </summary>
Public Class AppContentSelector
    Inherits DynamicTemplateSelector
    Public Shared Property OverrideAppTemplate As DataTemplate

    Public Overrides Function SelectTemplate(item As Object, container As DependencyObject) As DataTemplate
        If Not OverrideAppTemplate Is Nothing Then
            Return OverrideAppTemplate
        Else
            Return MyBase.SelectTemplate(item, container)
        End If
    End Function
End Class
