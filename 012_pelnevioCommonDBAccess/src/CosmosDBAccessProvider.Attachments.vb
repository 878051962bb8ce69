' Keeps each document's attachments in a separate Cosmos DB library document whose id is the
' document id prefixed with "att-v2-", and reads, rewrites or lists that library's attachmentsv1
' list. Writes and deletes both load the whole library through GetAttachmentLibrary, change the
' list in memory and upload the whole library back through UploadDocument. Listing maps each
' stored entry through a factory supplied by the caller.
Imports System.Net
Imports System.Threading.Tasks
Imports Microsoft.Azure.Documents
Imports Microsoft.Azure.Documents.Client
Imports NLog

Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Syrenia

Partial Public Class CosmosDBAccessProvider
	Inherits UniqueModelBase

#Region "Attachment Management"

    Public Async Function GetAttachmentLibrary(documentID As String, collection As String, Optional createIfNotExists As Boolean = False) As Task(Of AttachmentLibrary)
        Try
            Dim client = Await Config.Connector.ServeClientAsync()
            ' The library id comes from the document id, so "42" reads "att-v2-42", while the
            ' request options are still built from the plain documentID.
            Dim docUri = UriFactory.CreateDocumentUri(Config.DatabaseName, collection, $"att-v2-{documentID}")
            Dim create As Boolean = False
            Try
                Dim libDoc = Await client.ReadDocumentAsync(Of AttachmentLibrary)(docUri, GetRequestOptions(documentID))

                Return libDoc.Document
            Catch ex As DocumentClientException
                If ex.StatusCode = HttpStatusCode.NotFound Then
                    ' Only a 404 counts as a missing library; any other client error is wrapped
                    ' and rethrown.
                    create = True
                Else
                    Throw New Exception("DocumentClientException while getting Attachment Library", ex)
                End If
            Catch ex As Exception
                Throw New Exception("Error while getting Attachment Library", ex)
            End Try

            ' A missing library yields Nothing unless createIfNotExists is set, in which case a
            ' new one is created and returned.
            If create AndAlso createIfNotExists Then
                Return Await CreateAttachmentLibrary(documentID, collection)
            End If

            Return Nothing
        Catch ex As Exception
            ' Every failure is logged with the document and collection before being rethrown to
            ' the caller.
            log.Error(ex, "Error while getting Attachment Library for {0} in {1}", Function() {documentID, collection})
            Throw ex
        End Try
    End Function

    Public Async Function DeleteAttachmentAsync(documentID As String, collection As String, attachment As AttachmentBase) As Task(Of Boolean)
        Dim client = Await Config.Connector.ServeClientAsync
        Dim attachmentLib = Await GetAttachmentLibrary(documentID, collection, False)
        If attachmentLib IsNot Nothing Then
            Try
                ' If no entry has this Id, the library is still uploaded and True returned; upload
                ' failures give False, but lookup errors still throw.
                attachmentLib.attachmentsv1.RemoveAll(Function(A) A.Id = attachment.Id)

                Await UploadDocument(attachmentLib, collection)

                Return True
            Catch ex As Exception
                log.Warn(ex, "Error while Deleting Attachment")
                Return False
            End Try
        End If

        Return False
    End Function

    Public Async Function WriteAttachmentAsync(documentID As String, collection As String, attachment As AttachmentBase) As Task(Of AttachmentBase)
        Dim client = Await Config.Connector.ServeClientAsync
        Dim attachmentLib = Await GetAttachmentLibrary(documentID, collection, True)

        ' Removing entries with the same Id first keeps one entry per Id, so rewriting an
        ' attachment replaces it and moves it to the end.
        attachmentLib.attachmentsv1.RemoveAll(Function(A) A.Id = attachment.Id)
        attachmentLib.attachmentsv1.Add(attachment)

        Await UploadDocument(attachmentLib, collection)
        Return attachment
    End Function

    Public Async Function ListAttachments(Of TAttachment As AttachmentBase)(docID As String, collection As String, factory As Func(Of AttachmentBase, TAttachment)) As Task(Of List(Of TAttachment))
        Dim ret As New List(Of TAttachment)
        Dim client = Await Config.Connector.ServeClientAsync
        Dim attachmentLib = Await GetAttachmentLibrary(docID, collection, False)
        ' A missing library or an empty list gives an empty list, never Nothing.
        If attachmentLib IsNot Nothing Then
            If attachmentLib.attachmentsv1.Count > 0 Then

                For Each attachment In attachmentLib.attachmentsv1
                    ret.Add(factory(attachment))
                Next
            End If
        End If

        Return ret
    End Function

#End Region


End Class
