Imports System.IO
Imports GalaSoft.MvvmLight.Messaging
Imports Microsoft.WindowsAzure.Storage

''' <summary>
''' Attachment files in blob storage as the program keeps them (017's WPFServiceLocator builds
''' ServiceAttachments over the StorageConnectionString setting). Needs the blob stand-in
''' (bash stubs/azurite/start.sh); STORAGE_CONNECTION_STRING overrides the program's default.
''' </summary>
Public Class AttachmentFileTests

    <Fact>
    Public Async Function AttachmentFileUploadsDownloadsBackAndDeletes() As Task
        Dim storage = Environment.GetEnvironmentVariable("STORAGE_CONNECTION_STRING")
        If String.IsNullOrWhiteSpace(storage) Then storage = "UseDevelopmentStorage=true"
        Dim root = Path.Combine(Path.GetTempPath(), "attachments-" & Guid.NewGuid().ToString("N"))
        Dim source = Path.Combine(root, "Angebot Dach.txt")
        Directory.CreateDirectory(root)
        File.WriteAllText(source, "Angebot: Dachsanierung, 42 m² Ziegel")
        Dim messenger As New Messenger()
        Dim messages As New List(Of String)
        messenger.Register(Of ServiceAttachments.AttachmentIOMessage)(Me, Sub(m) messages.Add(m.Direction.ToString()))
        Try
            Dim here As New ServiceAttachments(Path.Combine(root, "here"), storage, "customer", messenger)
            Dim attachment = Await here.MakeAttachmentAsync(source)
            Assert.Equal("Angebot Dach.txt", attachment.OriginalFilename)
            Assert.Equal("text/plain", attachment.ContentType)
            Assert.EndsWith("/customer/" & attachment.Id, attachment.MediaLink)

            ' Another machine rebuilds the attachment from its stored record, as GetAttachments does
            ' through AttachmentFactory, and downloads the file.
            Dim there As New ServiceAttachments(Path.Combine(root, "there"), storage, "customer", messenger)
            Dim loaded = there.AttachmentFactory(attachment)
            Assert.False(loaded.IsLocalCopyPresent)
            Dim downloaded = Await loaded.Fetch()
            Assert.Equal(File.ReadAllBytes(source), File.ReadAllBytes(downloaded))
            Assert.Equal(attachment.CheckSum, FileHelper.GetCheckSum(downloaded))

            Assert.True(Await loaded.DeleteAsync())
            Assert.False(File.Exists(downloaded))
            Dim gone = Await Assert.ThrowsAsync(Of StorageException)(Function() there.BlobFactory(attachment.Id).StreamBlobAsync(New MemoryStream()))
            Assert.Equal(404, gone.RequestInformation.HttpStatusCode)
            Assert.Equal({"Uploaded", "Downloaded"}, messages)
        Finally
            Directory.Delete(root, True)
        End Try
    End Function
End Class
