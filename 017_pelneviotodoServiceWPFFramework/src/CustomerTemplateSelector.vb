' Chooses a data template for a view model whose descriptor names a custom template, and looks
' that name up in the client environment's template resources. Any other item falls back to the
' base dynamic selection, and so does a lookup that throws.
Imports System.Windows
Imports pelnevio.Common.WPFControls
Imports pelnevio.Common.Logging

Public Class CustomerTemplateSelector
    Inherits DynamicTemplateSelector

    Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger)

    Public Overrides Function SelectTemplate(item As Object, container As DependencyObject) As DataTemplate
        Try
            ' All four conditions must hold: a non-null ViewModelBase that has a descriptor with a
            ' non-empty CustomTemplateName.
            If item IsNot Nothing AndAlso TypeOf item Is Common.ViewModel.ViewModelBase AndAlso CType(item, Common.ViewModel.ViewModelBase).FromDescriptor IsNot Nothing AndAlso CType(item, Common.ViewModel.ViewModelBase).FromDescriptor.CustomTemplateName <> "" Then
                Return WPFServiceLocator.ClientEnvironment.Templates.Resource.GetTemplate(CType(item, Common.ViewModel.ViewModelBase).FromDescriptor.CustomTemplateName)
            End If
        Catch ex As Exception
            ' The exception is logged and swallowed, so the base selector below still gets a
            ' chance to pick a template.
            log.Error(ex, "Error Selecting Pane Template")
        End Try

        Return MyBase.SelectTemplate(item, container)
    End Function
End Class
