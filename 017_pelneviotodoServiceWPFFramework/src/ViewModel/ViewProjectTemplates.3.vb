' Lists a project's document templates as ViewTemplate items and supports looking them up,
' creating them and saving them. It reuses the attachment list of its base class but stores
' templates under their own collection ID and wraps every attachment as a ViewTemplate. Writes go
' through _AttachmentManager and _SourceDatabase. The shared Singleton instance is tied to the
' session's project at first access.
Imports System.Threading.Tasks
Imports System.Windows.Input
Imports GalaSoft.MvvmLight.CommandWpf
Imports pelnevio.Common.DBAccess
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.todoService.DBAccess
Imports pelnevio.todoService.ViewModel
Imports Newtonsoft.Json
Imports OpenXmlPowerTools
Imports Scriban

Namespace ViewModel

    Public Class ViewProjectTemplates : Inherits ViewDocumentAttachments

        Protected Overrides Function _GetDisplayName() As Task(Of String)
            Return Task.FromResult("Dokumentvorlagen")
        End Function

        ''' <summary>
        ''' Returns Nothing when the list could not be loaded or no template has the given
        ''' ShortName; in that second case First throws, and the exception is caught and logged as a
        ''' warning.
        ''' </summary>
        Public Async Function GetTemplate(shortName As String) As Task(Of ViewTemplate)
            Dim al As ViewTemplate = Nothing
            If Await AssertLoaded() Then
                Try
                    al = CType(AttachmentList.Value.First(Function(a)
                                                              Return CType(a, ViewTemplate).TemplateInfo.ShortName = shortName
                                                          End Function), ViewTemplate)
                Catch ex As Exception
                    log.Warn(ex, "Could not find Template {0}", Function() New Object() {shortName})
                End Try
            End If
            Return al

        End Function


        ''' <summary>
        ''' Builds the attachment from the draft's file and metadata first, then attaches it to this
        ''' list's collection; the new attachment is returned only when AttachAsync reports success,
        ''' otherwise Nothing.
        ''' </summary>
        Public Async Function CreateNew(draft As ViewTemplateDraft) As Task(Of ServiceAttachments.ServiceAttachment)
            Dim newA = Await _AttachmentManager.MakeAttachmentAsync(draft.SourceFilePath, draft.MetaData)
            Dim res = Await _SourceDatabase.AttachAsync(_AttachmentCollectionID, newA)
            Return If(res, newA, Nothing)

        End Function


        ''' <summary>
        ''' Writes the template's existing attachment object back to the same collection, so
        ''' metadata changed on it gets stored.
        ''' </summary>
        Public Function Update(source As ViewTemplate) As Task(Of Boolean)
            Return _SourceDatabase.AttachAsync(_AttachmentCollectionID, CType(source.Target, CosmosDBAccessProvider.AttachmentBase))
        End Function

        Public ReadOnly Property CreateNewTemplateCommand As ICommand = New RelayCommand(Sub() CreateNewTemplateExecute(New ViewTemplateDraft(Me)))

        Public ReadOnly Property CreateNewEmailTemplateCommand As ICommand = New RelayCommand(Sub() CreateNewTemplateExecute(New ViewEmailTemplate()))

        Private Sub CreateNewTemplateExecute(vm As ViewModelBase)
            WPFServiceLocator.CallIntoView(vm)
        End Sub

        Protected Overrides Function WrapAttachment(att As ServiceAttachments.ServiceAttachment) As ViewAttachment
            Return New ViewTemplate(att, Me)
        End Function

        Protected Overrides Sub OpenInPaneExecute()
            WPFServiceLocator.CallIntoView(New ViewProjectTemplates(_ProjectID) With {.IsOpenedInPane = True})
        End Sub

        ''' <summary>
        ''' The collection ID is the project ID plus a -templates suffix, so P7 gives P7-templates,
        ''' which keeps templates apart from the plain attachments stored under P7; _ProjectID is
        ''' kept so OpenInPaneExecute can build a second view for the same project.
        ''' </summary>
        Public Sub New(projectID As String)
            MyBase.New($"{projectID}-templates", TodoServiceLocator.CustomerDB, WPFServiceLocator.ServiceObjectAttachments)
            _ProjectID = projectID
        End Sub


        Public ReadOnly Property EmailTemplates As EmailTemplateLibrary
            Get
                Return TodoServiceLocator.GetService(Of EmailTemplateLibrary)()
            End Get
        End Property

        Private Shared _Singleton As ViewProjectTemplates

        ''' <summary>
        ''' Built lazily from the session project's ObjectID on the first read, and later reads
        ''' return that same instance.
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
