' Collects what a new template needs: a .docx source path chosen by the user, plus fresh metadata.
' When the create command runs, it passes itself to the owning ViewProjectTemplates, and that
' command is enabled only once a path has been chosen.
Imports System.Windows.Input
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.todoService.ViewModel
Imports pelnevio.Common

Namespace ViewModel
    Public Class ViewTemplateDraft
        Inherits pelnevio.Common.WPFControls.ConfirmableViewModelBase

        Private _SourceFilePath As String

        Public ReadOnly Property SourceFilePath As String
            Get
                Return _SourceFilePath
            End Get
        End Property

        Sub New(handler As ViewProjectTemplates)
            MyBase.New(Nothing)
            Me._Handler = handler
        End Sub

        Private _Handler As ViewProjectTemplates

        Private _MetaData As TemplateMetaData

        Public ReadOnly Property MetaData As TemplateMetaData
            Get
                If _MetaData Is Nothing Then
                    _MetaData = New TemplateMetaData()
                End If
                Return _MetaData
            End Get
        End Property

        Private ReadOnly _SelectFileCommand As ICommand = New GalaSoft.MvvmLight.CommandWpf.RelayCommand(AddressOf SelectFileCommandExecute)

        Public ReadOnly Property SelectFileCommand As ICommand
            Get
                Return _SelectFileCommand
            End Get
        End Property

        Private Sub SelectFileCommandExecute()
            ' Goes through Set so the path change is announced for binding. Whatever ChooseFile
            ' returns replaces the previous path.
            [Set](Function() SourceFilePath, _SourceFilePath, FileEncryption.ChooseFile("Word Dokument (*.docx)|*.docx"))
        End Sub

        Private ReadOnly _CreateNowCommand As ICommand =
                    New GalaSoft.MvvmLight.CommandWpf.RelayCommand(AddressOf CreateNowExecute, AddressOf CreateNowCanExecute)

        Public ReadOnly Property CreateNowCommand As ICommand
            Get
                Return _CreateNowCommand
            End Get
        End Property

        Private Async Sub CreateNowExecute()
            ' The handler uploads SourceFilePath with MetaData. Its returned attachment, or
            ' Nothing when attaching fails, is discarded here.
            Await _Handler.CreateNew(Me)
        End Sub

        Private Function CreateNowCanExecute() As Boolean
            ' VB string equality treats Nothing as equal to "", so the command stays disabled both
            ' before any selection and after an empty one.
            Return Not SourceFilePath = ""
        End Function
    End Class
End Namespace
