Imports pelnevio.todoService.ServiceAttachments
Imports pelnevio.Common.Utilities

Namespace ViewModel
    ''' <summary>
    ''' Which attachment list ViewAttachmentsBase shows and how a subclass loads, adds, removes and opens attachments.
    ''' </summary>
    Partial Public MustInherit Class ViewAttachmentsBase

        ''' <summary>
        ''' The collection whose attachments are listed; views with the same ID share one list.
        ''' </summary>
        Protected _AttachmentCollectionID As String

        Private Shared _AttachmentLists As Dictionary(Of String, NewAsyncValueBase(Of ObservableCollection(Of ViewAttachment)))

        Protected MustOverride Function _LoadAttachments() As Task(Of ObservableCollection(Of ViewAttachment))

        Protected MustOverride Function CreateNewAttachmentAsync(filePath As String) As Task(Of ServiceAttachment)

        Protected MustOverride Sub OpenInPaneExecute()

        Friend MustOverride Function DeleteAttachmentReferenceAsync(obj As ServiceAttachment) As Task(Of Boolean)

    End Class
End Namespace
