' Lists, adds and removes the attachments filed under one collection ID in a CosmosDBBase, with a
' ServiceAttachments instance building the attachment objects. The overrides supply what
' ViewAttachmentsBase asks for: loading wraps each stored attachment, creating first makes the
' attachment and then attaches it to the collection, and deleting removes only the collection's
' reference.
Imports System.Collections.ObjectModel

Namespace ViewModel
    Public Class ViewDocumentAttachments
        Inherits ViewAttachmentsBase

        Private _ContentGroup As pelnevio.todoService.Definition.DefinitionContentGroup
        Protected _SourceDatabase As pelnevio.todoService.DBAccess.CosmosDBBase
        Protected _AttachmentManager As pelnevio.todoService.ServiceAttachments
        ''' <summary>
        ''' The project whose attachments or templates a subclass lists.
        ''' </summary>
        Protected _ProjectID As String

        Public Overrides Function _GetDefinition() As pelnevio.todoService.Definition.DefinitionBase
            ' If evaluates its second argument only when _ContentGroup is Nothing, so the first
            ' call creates the group and every later call returns that same instance.
            _ContentGroup = If(_ContentGroup, New pelnevio.todoService.Definition.DefinitionContentGroup)
            Return _ContentGroup
        End Function

        Public Sub New(collectionID As String, SourceDatabase As pelnevio.todoService.DBAccess.CosmosDBBase, AttachmentManager As pelnevio.todoService.ServiceAttachments, root As ViewServiceObject)
            MyBase.New(root)
            _AttachmentCollectionID = collectionID
            _SourceDatabase = SourceDatabase
            _AttachmentManager = AttachmentManager
        End Sub

        Protected Overrides Sub OpenInPaneExecute()
            ' The pane copy shares the collection ID, database, manager and root, so it shows the
            ' same attachments.
            WPFServiceLocator.CallIntoView(New ViewDocumentAttachments(_AttachmentCollectionID, _SourceDatabase, _AttachmentManager, RootObject) With {.IsOpenedInPane = True})
        End Sub

        Protected Overrides Async Function _LoadAttachments() As Task(Of ObservableCollection(Of ViewAttachment))
            Dim f As New ObservableCollection(Of ViewAttachment)
            For Each a In Await _SourceDatabase.GetAttachments(Of ServiceAttachments.ServiceAttachment)(_AttachmentCollectionID, AddressOf _AttachmentManager.AttachmentFactory)
                f.Add(WrapAttachment(a))
            Next

            Return f
        End Function

        Protected Overrides Async Function CreateNewAttachmentAsync(filePath As String) As Task(Of ServiceAttachments.ServiceAttachment)
            Dim obj = Await _AttachmentManager.MakeAttachmentAsync(filePath, Nothing)

            ' The new object is returned only when the database reports it attached; otherwise the
            ' caller gets Nothing even though the attachment object was already made.
            If Await _SourceDatabase.AttachAsync(_AttachmentCollectionID, obj) Then
                Return obj
            End If

            Return Nothing
        End Function

        Protected Overrides Function _GetDisplayName() As Task(Of String)
            Return Task.FromResult("Anhänge")
        End Function

        Friend Overrides Async Function DeleteAttachmentReferenceAsync(obj As ServiceAttachments.ServiceAttachment) As Task(Of Boolean)
            Return Await _SourceDatabase.RemoveAttachmentAsync(_AttachmentCollectionID, obj)
        End Function
    End Class
End Namespace
