' View model for one document template stored as an attachment. Its TemplateMetaData is read
' lazily from the attachment metadata and written back on save through the parent
' ViewProjectTemplates. Testing fetches the document, extracts its main text, prepends the
' optional Scriban init script and parses it, exposing the error flag and parser messages for
' binding.
Imports pelnevio.todoService.Common.ScribanHelper
Imports Scriban
Imports Scriban.Parsing
Imports System.Windows.Input
Imports GalaSoft.MvvmLight.CommandWpf

Namespace ViewModel
Public Class ViewTemplate
    Inherits ViewAttachment


    Sub New(modelObject As ServiceAttachments.ServiceAttachment, list As ViewAttachmentsBase, desc As pelnevio.todoService.ViewModel.ViewModelDescriptorBase)
        MyBase.New(modelObject, list, desc)

    End Sub

    Protected Overrides Function _GetDisplayName() As Threading.Tasks.Task(Of String)
        Return Task.FromResult(TemplateInfo.ShortName)
    End Function

    Private _TemplateInfo As TemplateMetaData = Nothing
    Public ReadOnly Property TemplateInfo As TemplateMetaData
        Get
            ' Parsed once and cached, so later changes to Target.MetaData are not picked up;
            ' missing metadata yields an empty TemplateMetaData.
            If _TemplateInfo Is Nothing Then
                If Target.MetaData IsNot Nothing Then
                    _TemplateInfo = CType(Target.MetaData, Newtonsoft.Json.Linq.JToken).ToObject(Of TemplateMetaData)()
                Else
                    _TemplateInfo = New TemplateMetaData
                End If
            End If
            Return _TemplateInfo
        End Get
    End Property
    Public ReadOnly Property SaveCommand As ICommand = New RelayCommand(AddressOf SaveExecute)

    Private Async Sub SaveExecute()
        ' Metadata must be serialised back onto the target before Update, or edits to TemplateInfo
        ' would not be saved.
        Target.MetaData = Newtonsoft.Json.Linq.JObject.FromObject(TemplateInfo)

        ' ParentVM must be a ViewProjectTemplates; any other parent makes the cast throw.
        Await CType(ParentVM, ViewProjectTemplates).Update(Me)
    End Sub

    Private _Tested As Boolean = False
    Public Property Tested As Boolean
        Get
            Return _Tested
        End Get
        Set(value As Boolean)
            MyBase.Set(Of Boolean)(Function() Tested, _Tested, value)
        End Set
    End Property

    ''' <command>TEST</command>
    Public ReadOnly Property TestCommand As ICommand = New RelayCommand(AddressOf TestExecute)

    Protected Function ExtendByScript(templateToRender As String) As String
        If TemplateInfo.ScribanInit <> "" Then
            ' Wraps the init script in a Scriban code block ahead of the template: ScribanInit "x
            ' = 1" gives "{{x = 1}}" followed by the template text.
            Return $"{{{{{TemplateInfo.ScribanInit}}}}}{templateToRender}"
        Else
            Return templateToRender

        End If
    End Function


    Private Async Sub TestExecute()
        ' Set before awaiting, so the flag shows that a test ran even if fetching fails.
        Tested = True
        Dim loaded = Await Target.Fetch

        ' An empty fetch skips parsing and keeps the previous error state.
        If loaded <> "" Then
            Dim paragraph = pelnevio.todoService.Common.ScribanHelper.WordHelpers.ExtractCleanMainPart(loaded)
            Dim parsedTemplate = Template.Parse(ExtendByScript(paragraph))
            TemplateHasErrors = parsedTemplate.HasErrors
            If parsedTemplate.HasErrors Then
                ' Messages are replaced only when errors exist; a successful parse leaves earlier
                ' messages in place.
                ParserMessages = parsedTemplate.Messages.ToList.Select(Function(M) New ScribanLogMessage(paragraph, M)).ToList
            End If
        End If
    End Sub

    Private _TemplateHasErrors As Boolean

    Public Property TemplateHasErrors As Boolean
        Get

            Return Me._TemplateHasErrors
        End Get
        Set(value As Boolean)
            MyBase.Set(Function() Me.TemplateHasErrors, Me._TemplateHasErrors, value)
        End Set
    End Property

    Private _ParserMessages As List(Of ScribanLogMessage)

    Public Property ParserMessages As List(Of ScribanLogMessage)
        Get
            Return Me._ParserMessages
        End Get
        Set(value As List(Of ScribanLogMessage))
            MyBase.Set(Function() Me.ParserMessages, Me._ParserMessages, value)
        End Set
    End Property

    ''' <summary>
    ''' Edit opens this same instance in a view.
    ''' </summary>
    Public ReadOnly Property EditCommand As ICommand = New RelayCommand(Sub() WPFServiceLocator.CallIntoView(Me))

End Class
End Namespace
