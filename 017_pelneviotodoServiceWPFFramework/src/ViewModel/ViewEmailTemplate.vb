' Shows an email template as an editable view model titled with the template's label.
Imports pelnevio.todoService.ViewModel

Namespace ViewModel
    Public Class ViewEmailTemplate
        Inherits ViewGenericObjectBase(Of EmailTemplate.Data, EmailTemplate)

        Public Sub New()
            ' Blank template in the main workspace with no descriptor; the title keeps its
            ' default.
            MyBase.New(New EmailTemplate(""), WPFServiceLocator.MainViewModel.WorkspaceContext, Nothing)
        End Sub

        Public Sub New(modelObject As EmailTemplate, displayContext As WorkspaceContext, desc As ViewModelDescriptorBase)
            MyBase.New(modelObject, displayContext, desc)
            ' Runs after the field initializer, so a loaded template's label replaces the default
            ' title.
            _Title = modelObject.WrappedObject.Label

        End Sub

        Private _Title As String = "Neue Email-Vorlage"

        Protected Overrides Function _GetDisplayName() As Task(Of String)
            Return Task.FromResult(_Title)

        End Function

    End Class

End Namespace
