' Keeps file attachments as block blobs in one Azure Storage container and mirrors each one on
' disk: a download copy named by its Id, and a working copy named by its original file name.
' ServiceAttachments holds the connection, the container and both folders, and builds
' ServiceAttachment and DirectBlob objects that call back into it for the container and
' directories. Uploads and downloads announce themselves through AttachmentIOMessage. A shared
' folder watcher on the working folder turns edits of opened .docx files into
' WorkingFileChangedMessage, which the matching attachment receives and re-uploads.
Imports GalaSoft.MvvmLight.Messaging
Imports pelnevio.Common.DBAccess
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities
Imports Microsoft.WindowsAzure.Storage
Imports Microsoft.WindowsAzure.Storage.Blob
Imports MimeMapping
Imports Newtonsoft.Json.Linq
Public Class ServiceAttachments
    Private _WorkingDirectory As String
    Private _DownloadDirectory As String
    Private _Container As String
    Private _StorageConnectionString As String
    Private _StorageClient As CloudBlobClient
    Private _Messenger As IMessenger

    Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger())

    ''' <summary>
    ''' Sets only the storage settings; the directories and messengers stay unset, so this instance
    ''' is meant for blob access rather than local copies.
    ''' </summary>
    Public Sub New(storageConnectionString As String, container As String)
        _Container = container
        _StorageConnectionString = storageConnectionString
    End Sub

    Public Sub New(workingDirectory As String, storageConnectionString As String, container As String, msg As IMessenger)
        _Container = container
        ' The messengers are Shared, so every instance sends through the messenger passed by the
        ' most recently constructed ServiceAttachments.
        WorkingFileChangedMessage._Messenger = msg
        AttachmentIOMessage._Messenger = msg
        ' Both folders sit under a per-container subfolder, e.g. "C:\data" and "Docs" give
        ' C:\data\Docs\work and C:\data\Docs\download.
        _WorkingDirectory = IO.Path.Combine(workingDirectory, container, "work")
        _DownloadDirectory = IO.Path.Combine(workingDirectory, container, "download")
        _StorageConnectionString = storageConnectionString
    End Sub

    Private ReadOnly Property DownloadDirectory As String
        Get
            ' Creates the folder on each access so callers can write to the path without checking;
            ' this is a no-op once it exists.
            IO.Directory.CreateDirectory(_DownloadDirectory)
            Return _DownloadDirectory
        End Get
    End Property

    ''' <summary>
    ''' Shared across all instances, so only one watcher exists and it watches the working folder of
    ''' whichever instance first reads the property.
    ''' </summary>
    Private Shared _WorkingDirectoryWatcher As LazyFolderWatcher

    Public ReadOnly Property WorkingDirectoryWatcher As LazyFolderWatcher
        Get
            If _WorkingDirectoryWatcher Is Nothing Then
                ' Only .docx files in the working folder raise change events.
                _WorkingDirectoryWatcher = New LazyFolderWatcher(WorkingDirectory, "*.docx")
                AddHandler _WorkingDirectoryWatcher.Changed, AddressOf FileHasChanged
            End If
            Return _WorkingDirectoryWatcher
        End Get
    End Property
    Private ReadOnly Property WorkingDirectory As String
        Get
            IO.Directory.CreateDirectory(_WorkingDirectory)
            Return _WorkingDirectory
        End Get
    End Property

    Private Sub FileHasChanged(sender As Object, e As IO.FileSystemEventArgs)
        ' Created, deleted and renamed events are ignored; only content changes are forwarded.
        If e.ChangeType = IO.WatcherChangeTypes.Changed Then
            WorkingFileChangedMessage.Send(e.FullPath)
        End If

    End Sub

    Private _Storage As CloudStorageAccount
    Private isCreated As Boolean
    Private ReadOnly Property StorageClient As CloudBlobClient
        Get
            ' Parses the connection string only while neither the account nor the client is known;
            ' when parsing fails the property returns Nothing after logging a warning.
            If _StorageClient Is Nothing AndAlso _Storage Is Nothing Then
                If Not CloudStorageAccount.TryParse(_StorageConnectionString, _Storage) Then
                    log.Warn("Could not connect to cloud storage")
                Else
                    _StorageClient = _Storage.CreateCloudBlobClient()
                End If
            End If
            Return _StorageClient
        End Get
    End Property

    ''' <summary>
    ''' Wraps an existing attachment record; no metadata is passed to the constructor because
    ''' FromAttachment fills the object from base.
    ''' </summary>
    Public Function AttachmentFactory(base As CosmosDBAccessProvider.AttachmentBase) As ServiceAttachment
        Dim sa = New ServiceAttachment(Me, Nothing)
        sa.FromAttachment(base)
        Return sa
    End Function

    ''' <summary>
    ''' Gives stream access to a blob by its id without creating local copies or the container.
    ''' </summary>
    Public Function BlobFactory(id As String) As DirectBlob
        Return New DirectBlob(id, Me)
    End Function
    Public Class WorkingFileChangedMessage

        ''' <summary>
        ''' Full path of the changed file; it is also used as the messenger token.
        ''' </summary>
        Public Path As String

        Friend Shared _Messenger As IMessenger

        Public Shared Sub Send(changedPath As String)
            Dim message = New WorkingFileChangedMessage() With {.Path = changedPath}
            ' The path is sent as the token, so only recipients registered with exactly the same
            ' path string receive the message.
            _Messenger.Send(message, changedPath)
        End Sub
    End Class

    Public Class AttachmentIOMessage

        Public Enum Directions
            Undefined
            Downloaded
            Uploaded
            Created
        End Enum

        ''' <summary>
        ''' ID of attachment
        ''' </summary>
        Public FileID As String
        Public Direction As Directions

        Friend Shared _Messenger As IMessenger

        Public Shared Sub Send(id As String, action As Directions)
            Dim message = New AttachmentIOMessage() With {.FileID = id, .Direction = action}
            ' Sent without a token, so every recipient registered for this message type receives
            ' it.
            _Messenger.Send(message)
        End Sub
    End Class

    Public Class DirectBlob
        Private _AttachmentManager As ServiceAttachments
        Private _ID As String
        Public Sub New(blobId As String, mgr As ServiceAttachments)
            ID = blobId
            _AttachmentManager = mgr
        End Sub

        Public Function StreamBlobAsync(target As IO.Stream) As Threading.Tasks.Task
            ' Streams the blob straight into target; the caller owns the stream and must position
            ' or dispose it.
            Return _AttachmentManager.GetContainer.GetBlockBlobReference(ID).DownloadToStreamAsync(target)
        End Function

        Public Property ID As String
            Get
                Return _ID
            End Get
            Set
                _ID = Value
            End Set
        End Property
    End Class

    Private Function GetContainer() As CloudBlobContainer
        ' Container names are lowercased because Azure Storage accepts only lowercase container
        ' names, e.g. "Docs" becomes "docs".
        Return StorageClient.GetContainerReference(_Container.ToLower)
    End Function

    Public Class ServiceAttachment
        Inherits CosmosDBAccessProvider.AttachmentBase

        Private _AttachmentManager As ServiceAttachments
        Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger())

        Sub New(manager As ServiceAttachments, metaData As Object)
            ' Arbitrary metadata is serialized into a JObject; Nothing leaves the base metadata
            ' untouched.
            If metaData IsNot Nothing Then
                MyBase.MetaData = JObject.FromObject(metaData)
            End If
            _AttachmentManager = manager
        End Sub

        ''' <summary>
        ''' The value comes from _LoadAttachmentAsync, which downloads the blob when no local copy
        ''' exists and then yields the download path.
        ''' </summary>
        Private _AttachmentPath As NewAsyncValueBase(Of String) = New NewAsyncValueBase(Of String)(Function() _LoadAttachmentAsync(True))

        ''' <summary>
        ''' Gets the default location for the attachment to be loaded after downloading from CloudStorage.
        ''' This may return an empty string or a nonexistant path if the attachment has not been downloaded
        ''' </summary>
        Public ReadOnly Property AttachmentPath As NewAsyncValueBase(Of String)
            Get
                Return _AttachmentPath
            End Get
        End Property

        Private ReadOnly Property DownloadPath As String
            Get
                ' Reading the path fixes a new Guid as Id when none is set, so the local file and
                ' the blob name always share the same Id, e.g. Id "abc" maps to download\abc.att.
                If Id = "" Then Id = Guid.NewGuid.ToString
                Return IO.Path.Combine(_AttachmentManager.DownloadDirectory, Id & ".att")
            End Get
        End Property

        Private ReadOnly Property WorkingPath As String
            Get
                ' Uses the original file name, so the user opens a file with its familiar name;
                ' attachments with the same name share this path.
                Return IO.Path.Combine(_AttachmentManager.WorkingDirectory, IO.Path.GetFileName(OriginalFilename))
            End Get
        End Property


        Public ReadOnly Property IsLocalCopyPresent As Boolean
            Get
                Return IO.File.Exists(DownloadPath)
            End Get
        End Property

        ''' <summary>
        ''' Returns True only when a local copy existed and was deleted; a missing file or a failed
        ''' delete both give False.
        ''' </summary>
        Public Function DeleteLocal() As Boolean
            If IsLocalCopyPresent Then
                Try
                    log.Debug($"DELETING {DownloadPath}")
                    IO.File.Delete(DownloadPath)
                    Return True
                Catch ex As Exception
                    log.Error(ex, $"Could not delete local copy at  {DownloadPath}")
                    Return False
                End Try
            End If
            Return False
        End Function


        Public ReadOnly Property IsWorkingCopyPresent As Boolean
            Get
                Return IO.File.Exists(WorkingPath)
            End Get
        End Property

        Private Sub SetCheckSum()

        End Sub

        ''' <summary>
        ''' Tries to load the attachment locally, if a local copy is available it will be used
        ''' otherwise, the file will be downloaded from cloud storage
        ''' </summary>
        Private Async Function _LoadAttachmentAsync(force As Boolean) As Task(Of String)
            ' The download path is returned even when the download fails, so the file at that path
            ' may not exist.
            If Not IsLocalCopyPresent Then Await Download()
            Return DownloadPath
        End Function

        Private Async Function GetContainer() As Task(Of CloudBlobContainer)
            ' Ensures the container exists before any blob operation; the reference is returned
            ' even when creation throws.
            Dim container = _AttachmentManager.GetContainer
            Try
                Await container.CreateIfNotExistsAsync
            Catch e As Exception

            End Try
            Return container
        End Function

        Private Async Function GetBlobReference() As Task(Of CloudBlockBlob)
            Return (Await GetContainer()).GetBlockBlobReference(Id)
        End Function


        Public Async Function DeleteAsync() As Task(Of Boolean)
            Try
                ' Local and working copies are removed before the blob; the result is False when
                ' the blob did not exist or any step threw.
                If IsLocalCopyPresent Then FileHelper.TryDelete(DownloadPath)
                If IsWorkingCopyPresent Then FileHelper.TryDelete(WorkingPath)
                Return Await (Await GetBlobReference()).DeleteIfExistsAsync
            Catch e As Exception
                log.Warn(e, "Error while Deleting Attachment")
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Saves attachment to file and uploads to Server
        ''' </summary>
        Public Async Function PutFileAsync(filePath As String) As Task(Of Boolean)
            ' Sets the MIME type from the file extension and keeps the file name for the working
            ' copy, then copies the file to the download path so Upload has a local source.
            If Not IO.File.Exists(filePath) Then Return False
            ContentType = MimeUtility.GetMimeMapping(filePath)
            OriginalFilename = IO.Path.GetFileName(filePath)
            FileHelper.TryCopy(filePath, DownloadPath)
            Return Await Upload()
        End Function

        ''' <summary>
        ''' Replaces this Attachment with another file
        ''' </summary>
        Private Async Function Replace(fromPath As String) As Task(Of Boolean)
            ' Skips the copy when the source already is the download file, since a file cannot be
            ' copied onto itself.
            If Not fromPath = DownloadPath Then
                FileHelper.TryCopy(fromPath, DownloadPath)
            End If
            Return Await Upload()
        End Function

        ''' <summary>
        ''' Uploads the attachment from local storage to cloud storage
        ''' </summary>
        Private Async Function Upload() As Task(Of Boolean)
            ' Upload needs the local download copy; without it nothing is sent and False is
            ' returned.
            If IsLocalCopyPresent Then
                log.Debug("Uploading {0} as {1}", New Func(Of Object())(Function() {DownloadPath, Id}))
                Dim blb = Await GetBlobReference()
                Await blb.UploadFromFileAsync(DownloadPath)
                ' The checksum and MediaLink are recorded only after the upload succeeds, so they
                ' describe what is stored in the blob.
                CheckSum = FileHelper.GetCheckSum(DownloadPath)
                MediaLink = blb.Uri.ToString
                AttachmentIOMessage.Send(Id, AttachmentIOMessage.Directions.Uploaded)
                Return True
            End If
            Return False
        End Function


        Public Async Function Fetch() As Task(Of String)
            If Not IsLocalCopyPresent Then
                Await Download()
            End If
            Return DownloadPath
        End Function

        Public Async Function Open() As Task(Of String)
            ' The watcher is suspended while the working copy is written, so copying the file does
            ' not look like a user edit and trigger a re-upload.
            Using lw = _AttachmentManager.WorkingDirectoryWatcher.Suspend
                Await Fetch()
                FileHelper.TryCopy(DownloadPath, WorkingPath)
                FileHelper.TryOpen(WorkingPath)
                ' Registers for change messages whose token is this working path, linking later
                ' edits of the opened file back to this attachment.
                WorkingFileChangedMessage._Messenger.Register(Of WorkingFileChangedMessage)(Me, WorkingPath, AddressOf WorkingFileWasUpdated)
            End Using
            Return "OK"
        End Function

        Private Async Sub WorkingFileWasUpdated(obj As WorkingFileChangedMessage)
            If obj.Path <> WorkingPath Then Return
            ' Polls every 500 ms until an earlier upload of this attachment finishes, so saves
            ' arriving in quick succession are uploaded one after another.
            While Busy
                log.Debug("Waiting to Update {0} ", New Func(Of Object())(Function() {WorkingPath}))
                Await Task.Delay(500)
            End While
            Try
                Busy = True
                ' Copies the edited working copy over the download copy and uploads it.
                Await Replace(WorkingPath)
            Catch e As Exception
                log.Warn(e, "while Uploading working copy")
            Finally
                Busy = False
            End Try
        End Sub

        Private Busy As Boolean = False


        Private Async Function Download() As Task(Of Boolean)
            Try
                log.Debug($"DOWNLOADING {DownloadPath}")
                Dim blob = Await GetBlobReference()
                ' OpenOrCreate writes over any stale file at the download path.
                Await blob.DownloadToFileAsync(DownloadPath, IO.FileMode.OpenOrCreate)
                AttachmentIOMessage.Send(Id, AttachmentIOMessage.Directions.Downloaded)
                Await Task.Delay(500)
            Catch e As Exception
                log.Warn(e, "while Downloading")
                ' A partly written file is removed so IsLocalCopyPresent does not later report a
                ' broken copy as present.
                FileHelper.TryDelete(DownloadPath)
                Return False
            End Try
            Return True
        End Function

    End Class

    Public Async Function MakeAttachmentAsync(filePath As String, Optional metaData As Object = Nothing) As Task(Of ServiceAttachment)
        Dim att = New ServiceAttachment(Me, metaData)
        ' The result of PutFileAsync is discarded, so the attachment is returned even when the
        ' file was missing or nothing was uploaded.
        Await att.PutFileAsync(filePath)
        Return att
    End Function
End Class
