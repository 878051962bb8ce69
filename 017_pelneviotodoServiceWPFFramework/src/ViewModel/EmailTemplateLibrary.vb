Imports pelnevio.Common.Logging
Imports pelnevio.todoService.ViewModel.ViewModelBase

Namespace ViewModel
''' <summary>
''' Lists email templates through the generic library base, typed by the template's data, the
''' template and its view.
''' </summary>
Public Class EmailTemplateLibrary
    Inherits GenericLibraryBase(Of EmailTemplate.Data, EmailTemplate, ViewEmailTemplate)

    Private Shared ReadOnly log As LogService = New LogService(NLog.LogManager.GetCurrentClassLogger)

    ''' <summary>
    ''' No descriptor. The listed type is fixed, so the definition ID comes from EmailTemplate.
    ''' </summary>
    Public Sub New()
        MyBase.New(Nothing)
    End Sub

    ''' <summary>
    ''' Each template yields exactly one view, so the returned sequence always holds a single
    ''' element.
    ''' </summary>
    Protected Overrides Function _MakeViewsAsync(source As EmailTemplate) As Task(Of IEnumerable(Of ViewEmailTemplate))

        Dim view = New ViewEmailTemplate(source, Me.WorkspaceContext, Nothing)

        ' Nothing is awaited, so the one-element array is returned in an already completed task.
        Return Task.FromResult(Of IEnumerable(Of ViewEmailTemplate))({view})

    End Function

    Protected Overrides Function _DefinitionID() As String

        Return EmailTemplate.DefinitionIdentifier
    End Function
End Class
End Namespace
