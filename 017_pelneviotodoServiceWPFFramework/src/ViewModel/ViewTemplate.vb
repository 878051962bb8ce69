' Wraps one stored template attachment for editing and testing. Its metadata is deserialized
' lazily from the attachment's JSON into TemplateInfo and edited there. The save command writes it
' back as JSON and hands the attachment to the parent ViewProjectTemplates to re-attach. The test
' command fetches the template content, reduces it to its main Word part, prepends any Scriban
' init script and parses the result, exposing an error flag and parser messages for binding.
Imports System.Windows.Input
Imports pelnevio.Common.DBAccess
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.todoService.ViewModel
Imports Newtonsoft.Json.Linq
Imports Scriban

Namespace ViewModel
    Public Class ViewTemplate
        Inherits ViewAttachment
        Protected Overrides Function _GetDisplayName() As Task(Of String)
            Return Task.FromResult(TemplateInfo.ShortName)
        End Function
        Public Sub New(modelObject As ServiceAttachments.ServiceAttachment,
                       list As ViewAttachmentsBase,
                       desc As ViewModelDescriptorBase)
            MyBase.New(modelObject, list, desc)
        End Sub

        Private _TemplateInfo As TemplateMetaData = Nothing

        Public ReadOnly Property TemplateInfo As TemplateMetaData
            Get
                ' The value is cached after the first read, so later changes to Target.MetaData
                ' made elsewhere do not show here. When no metadata exists, a blank
                ' TemplateMetaData is used, and it becomes stored metadata on the next save.
                If _TemplateInfo Is Nothing Then
                    If Target.MetaData IsNot Nothing Then
                        _TemplateInfo = CType(Target.MetaData, JToken).ToObject(Of TemplateMetaData)
                    Else
                        _TemplateInfo = New TemplateMetaData()
                    End If
                End If
                Return _TemplateInfo
            End Get
        End Property

        Private ReadOnly _SaveCommand As ICommand = New GalaSoft.MvvmLight.CommandWpf.RelayCommand(AddressOf SaveExecute)

        Public ReadOnly Property SaveCommand As ICommand
            Get
                Return _SaveCommand
            End Get
        End Property

        Private Async Sub SaveExecute()
            ' The cached metadata is serialized back onto the attachment before updating, because
            ' Update only re-attaches Target. The parent is cast to ViewProjectTemplates, the list
            ' type that creates these wrappers.
            Target.MetaData = JObject.FromObject(TemplateInfo)
            Await CType(ParentVM, ViewProjectTemplates).Update(Me)
        End Sub

        Private _Tested As Boolean = False

        ''' <summary>
        ''' True, if the test button has been clicked.
        ''' </summary>
        Public Property Tested As Boolean
            Set(value As Boolean)
                [Set](Function() Tested, _Tested, value)
            End Set
            Get
                Return _Tested
            End Get
        End Property

        Private ReadOnly _TestCommand As ICommand = New GalaSoft.MvvmLight.CommandWpf.RelayCommand(AddressOf TestExecute)

        Public ReadOnly Property TestCommand As ICommand
            Get
                Return _TestCommand
            End Get
        End Property

        Protected Function ExtendByScript(templateToRender As String) As String
            If Not TemplateInfo.ScribanInit = "" Then
                ' Doubled braces are escapes in VB interpolation, so an init script "x = 1" turns
                ' "Hello" into "{{x = 1}}Hello", a Scriban code block that runs ahead of the
                ' template. An empty or Nothing script leaves the text unchanged.
                Return $"{{{{{TemplateInfo.ScribanInit}}}}}{templateToRender}"
            End If
            Return templateToRender
        End Function

        Private Async Sub TestExecute()
            ' Tested is set before the fetch, so it stays true even when the content turns out
            ' empty and no parsing happens.
            Tested = True

            Dim preview = Await Target.Fetch()

            ' Empty content skips parsing entirely, leaving TemplateHasErrors and ParserMessages
            ' as they were.
            If Not preview = "" Then
                Dim cleanPreview = WordHelpers.ExtractCleanMainPart(preview)
                Dim parser = Template.Parse(ExtendByScript(cleanPreview))
                TemplateHasErrors = parser.HasErrors
                If parser.HasErrors Then
                    ' Messages are replaced only when errors exist, so a clean parse clears the
                    ' flag but keeps the previous message list. Each message is built from the
                    ' cleaned text, without the init prefix.
                    ParserMessages = (From M In parser.Messages.ToList Select New ScribanLogMessage(cleanPreview, M)).
                        ToList
                End If
            End If
        End Sub

        Private _TemplateHasErrors As Boolean

        Public Property TemplateHasErrors As Boolean
            Get
                Return _TemplateHasErrors
            End Get
            Set(value As Boolean)
                [Set](Function() TemplateHasErrors, _TemplateHasErrors, value)
            End Set
        End Property

        Private _ParserMessages As List(Of ScribanLogMessage)

        Public Property ParserMessages As List(Of ScribanLogMessage)
            Get
                Return _ParserMessages
            End Get
            Set(value As List(Of ScribanLogMessage))
                [Set](Function() ParserMessages, _ParserMessages, value)
            End Set
        End Property

        Private ReadOnly _EditCommand As ICommand =
                    New GalaSoft.MvvmLight.CommandWpf.RelayCommand(Sub() WPFServiceLocator.CallIntoView(Me))

        Public ReadOnly Property EditCommand As ICommand
            Get
                Return _EditCommand
            End Get
        End Property
    End Class
End Namespace
