' Chooses data templates using a typed context read from each container. SelectTemplate is sealed
' and always calls GetContextFromContainer first, then the overridable _SelectTemplate, whose base
' version ignores the context and returns DataTemplateSelector's default.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup

Public MustInherit Class ContextualTemplateSelectorBase(Of TContext)
    Inherits DataTemplateSelector

    Public MustOverride Function GetContextFromContainer(container As DependencyObject) As TContext

    Protected Overridable Function _SelectTemplate(item As Object, container As DependencyObject, context As TContext) As DataTemplate
        Return MyBase.SelectTemplate(item, container)
    End Function
    Public NotOverridable Overrides Function SelectTemplate(item As Object, container As DependencyObject) As DataTemplate
        Dim context As TContext = GetContextFromContainer(container)
        Return _SelectTemplate(item, container, context)
    End Function

End Class
