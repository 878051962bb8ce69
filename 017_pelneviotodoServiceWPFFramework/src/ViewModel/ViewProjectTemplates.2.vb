' View model for a project's document templates, kept as attachments in a collection separate from
' the project's ordinary attachments. Each stored attachment is wrapped as a ViewTemplate, and
' templates are looked up by their metadata short name. New templates are created from a draft and
' attached to the same collection, and edited ones are saved by attaching their target again. A
' shared instance bound to the session's current project is created on first use.
Imports pelnevio.todoService.Common
Imports GalaSoft.MvvmLight.CommandWpf
Imports System.Windows.Input
Imports pelnevio.Common.DBAccess
Imports pelnevio.todoService.Common.ViewModel
Imports Newtonsoft.Json.Linq
Imports pelnevio.Framework.Utilities
Imports Scriban
Imports pelnevio.todoService.Common.ScribanHelper

Namespace ViewModel
Public Class ViewProjectTemplates
    Inherits ViewDocumentAttachments

    Protected Overrides Function _GetDisplayName() As Threading.Tasks.Task(Of String)
        Return Task.FromResult("Dokumentvorlagen")
    End Function


    Public Async Function GetTemplate(shortName As String) As Task(Of ViewTemplate)
        Dim template As ViewTemplate = Nothing
        ' When loading fails, no lookup happens and Nothing is returned.
        If Await Me.AssertLoaded() Then
            Try
                ' First throws when no short name matches; the catch logs it and leaves the result
                ' Nothing. Each item must be a ViewTemplate, which WrapAttachment provides.
                template = CType(AttachmentList.Value.First(Function(a) CType(a, ViewTemplate).TemplateInfo.ShortName = shortName), ViewTemplate)
            Catch ex As Exception
                log.Warn(ex, "Could not find Template {0}", Function() New Object() {shortName})
            End Try
        End If
        Return template
    End Function

    Public Async Function CreateNew(draft As ViewTemplateDraft) As Task(Of ServiceAttachments.ServiceAttachment)
        Dim att = Await _AttachmentManager.MakeAttachmentAsync(draft.SourceFilePath, draft.MetaData)
        ' Returns the attachment only if the database accepts it; otherwise the result is Nothing.
        If Await Me._SourceDatabase.AttachAsync(Me._AttachmentCollectionID, att) Then
            Return att
        End If
        Return Nothing

    End Function
    Public Function Update(source As ViewTemplate) As Task(Of Boolean)
        ' Saving re-attaches the template's underlying attachment to the same collection, so its
        ' current metadata is written back.
        Return Me._SourceDatabase.AttachAsync(Me._AttachmentCollectionID, source.Target)
    End Function

    Public ReadOnly Property CreateNewTemplateCommand As ICommand = New RelayCommand(Sub() CreateNewTemplateExecute(New ViewTemplateDraft(Me)))
    Public ReadOnly Property CreateNewEmailTemplateCommand As ICommand = New RelayCommand(Sub() CreateNewTemplateExecute(New ViewEmailTemplate))

    Private Sub CreateNewTemplateExecute(vm As ViewModelBase)
        WPFServiceLocator.CallIntoView(vm)

    End Sub

    Protected Overrides Function WrapAttachment(att As ServiceAttachments.ServiceAttachment) As ViewAttachment
        Return New ViewTemplate(att, Me, Nothing)
    End Function

    Protected Overrides Sub OpenInPaneExecute()
        ' Opens a fresh instance for the same project, flagged as shown in a pane, rather than
        ' reusing this one.
        WPFServiceLocator.CallIntoView(New ViewProjectTemplates(_ProjectID) With {.IsOpenedInPane = True})
    End Sub


    Public Sub New(projectID As String)
        ' The "-templates" suffix keeps this collection apart from the project's plain
        ' attachments, which use the bare project ID.
        MyBase.New(projectID & "-templates", TodoServiceLocator.CustomerDB, WPFServiceLocator.ServiceObjectAttachments, Nothing)
        _ProjectID = projectID

    End Sub
    Public ReadOnly Property EmailTemplates As EmailTemplateLibrary
        Get
            Return TodoServiceLocator.GetService(Of EmailTemplateLibrary)
        End Get
    End Property

    Private Shared _Singleton As ViewProjectTemplates
    Public Shared ReadOnly Property Singleton As ViewProjectTemplates
        Get
            ' Built once from the session's project at first access; later project changes do not
            ' rebuild it.
            If _Singleton Is Nothing Then
                _Singleton = New ViewProjectTemplates(CType(TodoServiceLocator.SessionContext.Project, GenericObjectBase).ObjectID)
            End If

            Return _Singleton
        End Get
    End Property
End Class
End Namespace
