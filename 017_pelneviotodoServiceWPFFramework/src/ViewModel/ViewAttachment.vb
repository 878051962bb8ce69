' Wraps one service attachment as an item in an attachment list view model and gives it open,
' delete and download commands. The constructor shares the list's workspace context and registers
' the item as the list's child. Deletion runs in a fixed order: the stored attachment, then its
' reference held by the parent list, then the item's removal from the displayed collection.
Imports GalaSoft.MvvmLight.CommandWpf
Imports GalaSoft.MvvmLight.Threading
Imports pelnevio.Common.DBAccess
Imports pelnevio.todoService.Entities
Imports pelnevio.todoService.ServiceAttachments
Imports pelnevio.todoService.ViewModel

Namespace ViewModel
Partial Public Class ViewAttachment
    Inherits pelnevio.Common.WPFControls.ConfirmableViewModelBase(Of ServiceAttachment)

    Sub New(modelObject As ServiceAttachment, list As ViewAttachmentsBase, desc As ViewModelDescriptorBase)
        ' The parent list's workspace context is reused, so every item works in the same context
        ' as its list.
        MyBase.New(modelObject, list.WorkspaceContext, desc)
        list.AddChild(Me)
    End Sub

    Private _OpenCommand As New RelayCommand(Async Sub() Await Target.Open())
    Public ReadOnly Property OpenCommand As RelayCommand
        Get
            Return _OpenCommand
        End Get
    End Property

    Private _DeleteCommand As New RelayCommand(AddressOf DeleteExecute)
    Public ReadOnly Property DeleteCommand As RelayCommand
        Get
            Return _DeleteCommand
        End Get
    End Property

    Private _DownloadCommand As New RelayCommand(Async Sub() Await DownloadAsync())
    Public ReadOnly Property DownloadCommand As RelayCommand
        Get
            Return _DownloadCommand
        End Get
    End Property

    ''' <summary>
    ''' Async Sub because RelayCommand needs a void handler; any answer other than OK, including
    ''' closing the box, leaves the attachment untouched.
    ''' </summary>
    Private Async Sub DeleteExecute()
        If _
            MsgBox("Der Anhang " & Target.OriginalFilename & " wird unwiederruflich gelöscht!", MsgBoxStyle.OkCancel,
                   "Anhang löschen") <> MsgBoxResult.Ok Then Exit Sub
        Await DeleteAsync()
    End Sub


    ''' <summary>
    ''' ParentVM is cast to ViewAttachmentsBase, so the item must sit under such a list or the cast
    ''' throws.
    ''' </summary>
    Public Async Function DeleteAsync() As Task
        Dim result = Await Target.DeleteAsync
        Dim attList = DirectCast(ParentVM, ViewAttachmentsBase)
        Dim removed = Await attList.DeleteAttachmentReferenceAsync(Target)

        ' The removal is marshalled to the UI thread because the collection is bound to the view.
        DispatcherHelper.CheckBeginInvokeOnUI(Sub() attList.AttachmentList.Value.Remove(Me))
    End Function
End Class
End Namespace
