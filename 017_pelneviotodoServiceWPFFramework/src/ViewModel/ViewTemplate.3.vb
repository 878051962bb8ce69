' Represents one stored template attachment, with its parsed metadata and commands to save, test
' and edit it. TemplateInfo is deserialized from the attachment's JSON metadata on first use and
' edited in memory. SaveCommand serializes it back and hands the attachment to the parent
' ViewProjectTemplates. TestCommand fetches the template, extracts the Word main part, parses it
' with Scriban and publishes TemplateHasErrors and ParserMessages for the view.
Imports System.Threading.Tasks
Imports System.Windows.Input
Imports GalaSoft.MvvmLight.CommandWpf
Imports pelnevio.Common.DBAccess
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.todoService.DBAccess
Imports pelnevio.todoService.ViewModel
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports OpenXmlPowerTools
Imports Scriban

Namespace ViewModel

    Public Class ViewTemplate : Inherits ViewAttachment

        Protected Overrides Function _GetDisplayName() As Task(Of String)
            Return Task.FromResult(TemplateInfo.ShortName)
        End Function

        Public Sub New(modelObject As ServiceAttachments.ServiceAttachment, list As ViewAttachmentsBase, Optional desc As ViewModelDescriptorBase = Nothing)
            MyBase.New(modelObject, list, desc)
        End Sub

        Private _TemplateInfo As TemplateMetaData = Nothing

        ''' <summary>
        ''' Cached after the first read, so edits made through it last until SaveExecute writes them
        ''' back; missing metadata yields an empty TemplateMetaData rather than Nothing.
        ''' </summary>
        Public ReadOnly Property TemplateInfo As TemplateMetaData
            Get
                If _TemplateInfo Is Nothing Then
                    If Target.MetaData IsNot Nothing Then
                        _TemplateInfo = CType(Target.MetaData, JToken).ToObject(Of TemplateMetaData)()
                    Else
                        _TemplateInfo = New TemplateMetaData()
                    End If
                End If
                Return _TemplateInfo
            End Get
        End Property

        Public ReadOnly Property SaveCommand As ICommand = New RelayCommand(AddressOf SaveExecute)

        ''' <summary>
        ''' The parent view model must be a ViewProjectTemplates, since Update is reached through a
        ''' cast of ParentVM.
        ''' </summary>
        Private Async Sub SaveExecute()
            Target.MetaData = JObject.FromObject(TemplateInfo)
            Await CType(ParentVM, ViewProjectTemplates).Update(Me)
        End Sub

        Private _Tested As Boolean

        Public Property Tested As Boolean
            Get
                Return _Tested
            End Get
            Set(value As Boolean)
                [Set](Function() Tested, _Tested, value)
            End Set
        End Property

        Public ReadOnly Property TestCommand As ICommand = New RelayCommand(AddressOf TestExecute)

        ''' <summary>
        ''' Each pair of braces in the interpolated string yields one literal brace, so a
        ''' ScribanInit of "x = 1" becomes the prefix {{x = 1}}, a Scriban code block placed ahead
        ''' of the template text; an empty or Nothing value leaves the text unchanged.
        ''' </summary>
        Protected Function ExtendByScript(templateToRender As String) As String
            If TemplateInfo.ScribanInit <> "" Then
                Return $"{{{{{TemplateInfo.ScribanInit}}}}}{templateToRender}"
            End If
            Return templateToRender
        End Function

        ''' <summary>
        ''' Tested is set before the fetch, and an empty fetch result ends the run without touching
        ''' TemplateHasErrors or ParserMessages. ParserMessages is replaced only when the parse has
        ''' errors, and each message is paired with the text as it was before the ScribanInit prefix
        ''' was added.
        ''' </summary>
        Private Async Sub TestExecute()
            Tested = True
            Dim templateCnt = Await Target.Fetch()

            If templateCnt = "" Then Return

            Dim templateToRender As String
            templateToRender = WordHelpers.ExtractCleanMainPart(templateCnt)

            Dim t As Template = Template.Parse(ExtendByScript(templateToRender))
            TemplateHasErrors = t.HasErrors
            If (t.HasErrors) Then
                ParserMessages = t.Messages.ToList().Select(Function(M) New ScribanLogMessage(templateToRender, M)).ToList()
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


        Public ReadOnly Property EditCommand As ICommand = New RelayCommand(Sub() WPFServiceLocator.CallIntoView(Me))


    End Class


End Namespace
