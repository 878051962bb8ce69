Imports pelnevio.Common.Utilities

''' <summary>
''' LoadOrUpdate, which AttachmentLoadingInfoBase.vb calls after construction, upload and
''' deletion.
''' </summary>
Partial Public MustInherit Class AttachmentLoadingInfoBase

    ''' <summary>
    ''' Looks the attachment up again (loading the attachment list first), fetches its file and
    ''' reads its picture: Status is Ready with AttachmentPath set, Empty when there is no
    ''' attachment under the id, or Faulty with LastError. Async Sub: callers do not wait, failures
    ''' end here.
    ''' </summary>
    Private Async Sub LoadOrUpdate()
        Status = ContentLoadingStates.Loading
        Try
            If Attachments IsNot Nothing AndAlso _ID <> EMPTYATTACHMENT Then
                Await Attachments.AttachmentList.LoadValueAsync()
            End If
            Dim attachment = MyAttachment
            ' Bindings read MyAttachment again now that the list is loaded.
            RaisePropertyChanged(NameOf(MyAttachment))
            If attachment Is Nothing Then
                AttachmentPath = ""
                Status = ContentLoadingStates.Empty
            Else
                AttachmentPath = Await attachment.Target.Fetch()
                attachment.ReadImage(AttachmentPath)
                Status = ContentLoadingStates.Ready
            End If
        Catch ex As Exception
            log.Error(ex, "Error while loading PropertyAttachment")
            LastError = ex
            Status = ContentLoadingStates.Faulty
        End Try
    End Sub

End Class
