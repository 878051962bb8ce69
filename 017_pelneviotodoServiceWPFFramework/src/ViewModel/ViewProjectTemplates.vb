' Presents a project's document templates as an attachment list stored in the customer database
' under a collection ID made by appending "-templates" to the project ID, so project "P1" uses
' "P1-templates". Each stored attachment is wrapped as a ViewTemplate, and GetTemplate relies on
' that when it casts items and matches them by short name. A command opens a new
' ViewTemplateDraft, and the draft calls back into CreateNew, which uploads the file and then
' attaches it. Saving an existing template goes through Update, which re-attaches its target to
' the same collection.
Imports System.Windows.Input
Imports pelnevio.Common
Imports pelnevio.Common.DBAccess
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.todoService.ViewModel

Namespace ViewModel
    Public Class ViewProjectTemplates
        Inherits ViewDocumentAttachments
        ''' <summary>
        ''' Tries to find the requested template in the attachment list,
        ''' logs a warning and returns Nothing if there is no template with
        ''' this short name available.
        ''' </summary>
        ''' <param name="shortName">The shortname for which to look for</param>
        Public Async Function GetTemplate(shortName As String) As Task(Of ViewTemplate)
            Dim searchResult As ViewTemplate = Nothing
            ' If loading reports failure, the method returns Nothing without logging. Otherwise
            ' the first item in list order whose short name matches is returned, so with duplicate
            ' names the earliest one wins.
            If Await AssertLoaded() Then
                Try
                    searchResult =
                        CType(AttachmentList.Value.First(Function(a) CType(a, ViewTemplate).TemplateInfo.ShortName = shortName), ViewTemplate)
                Catch ex As Exception
                    ' First throws when no item matches, which ends up here and leaves the result
                    ' Nothing. An item that fails the cast to ViewTemplate ends up here the same
                    ' way.
                    log.Warn(ex, "Could not find Template {0}", Function() New Object() {shortName})
                End Try
            End If
            Return searchResult
        End Function

        Protected Overrides Function _GetDisplayName() As Task(Of String)
            Return Task.FromResult("Dokumentvorlagen")
        End Function

        Public Async Function CreateNew(draft As ViewTemplateDraft) As Task(Of ServiceAttachments.ServiceAttachment)
            Dim uploadResult =
                    Await _AttachmentManager.MakeAttachmentAsync(draft.SourceFilePath, draft.MetaData)
            ' The upload runs first. If attaching it to the collection then fails, the method
            ' returns Nothing even though the upload has already happened.
            If Await _SourceDatabase.AttachAsync(_AttachmentCollectionID, uploadResult) Then
                Return uploadResult
            End If
            Return Nothing
        End Function

        Public Function Update(source As ViewTemplate) As Task(Of Boolean)
            ' Re-attaches the template's existing target, so whatever metadata was written onto it
            ' beforehand is what gets stored. The task yields the database's success flag.
            Return _SourceDatabase.AttachAsync(_AttachmentCollectionID, source.Target)
        End Function

        ''' <summary>
        ''' Each run opens a new draft bound to this list, so a completed draft reports back to this
        ''' instance's CreateNew.
        ''' </summary>
        Private ReadOnly _CreateNewTemplateCommand As ICommand =
            New GalaSoft.MvvmLight.CommandWpf.RelayCommand(Sub() CreateNewTemplateExecute(New ViewTemplateDraft(Me)))

        Public ReadOnly Property CreateNewTemplateCommand As ICommand
            Get
                Return _CreateNewTemplateCommand
            End Get
        End Property

        Private ReadOnly _CreateNewEmailTemplateCommand As ICommand =
                    New GalaSoft.MvvmLight.CommandWpf.RelayCommand(Sub() CreateNewTemplateExecute(New ViewEmailTemplate()))

        Public ReadOnly Property CreateNewEmailTemplateCommand As ICommand
            Get
                Return _CreateNewEmailTemplateCommand
            End Get
        End Property

        Private Sub CreateNewTemplateExecute(vm As ViewModelBase)
            WPFServiceLocator.CallIntoView(vm)
        End Sub

        ''' <summary>
        ''' Every attachment becomes a ViewTemplate, and both GetTemplate and ViewTemplate's save
        ''' rely on this when they cast.
        ''' </summary>
        Protected Overrides Function WrapAttachment(att As ServiceAttachments.ServiceAttachment) As ViewAttachment
            Return New ViewTemplate(att, Me, Nothing)
        End Function

        Protected Overrides Sub OpenInPaneExecute()
            ' Opens a separate instance for the same project rather than reusing this one, marked
            ' as shown in a pane.
            WPFServiceLocator.CallIntoView(New ViewProjectTemplates(_ProjectID) With {.IsOpenedInPane = True})
        End Sub

        Sub New(projectID As String)
            MyBase.New(String.Concat(projectID, "-templates"), pelnevio.todoService.Common.TodoServiceLocator.CustomerDB,
                       WPFServiceLocator.ServiceObjectAttachments, Nothing)
            _ProjectID = projectID
        End Sub

        Public ReadOnly Property EmailTemplates As EmailTemplateLibrary
            Get
                Return TodoServiceLocator.GetService(Of EmailTemplateLibrary)()
            End Get
        End Property

        Private Shared _Singleton As ViewProjectTemplates

        ''' <summary>
        ''' The instance is built once, on first access, from the session's current project. Later
        ''' reads return that same instance whatever project the session holds at that point.
        ''' </summary>
        Public Shared ReadOnly Property Singleton As ViewProjectTemplates
            Get
                If _Singleton Is Nothing Then
                    _Singleton = New ViewProjectTemplates(TodoServiceLocator.SessionContext.Project.ObjectID)
                End If
                Return _Singleton
            End Get
        End Property

    End Class

End Namespace
