' Exposes a SharePoint site as a tree of folder and file URIs for UriTreeProviderBase. InitAsync
' must run first: it builds the shared ClientContext from the configured URI and credentials and
' loads the web, and WebContext throws until then. Each operation queues loads or changes on that
' one context, then sends them together with ExecuteQueryAsync on the supplied TaskFactory. The
' first folder lookup also records the root folder path and ensures it and each configured root
' folder exist.
Imports Microsoft.SharePoint.Client
Imports System.Security
Imports Microsoft.SharePoint.Client.File
Imports Microsoft.SharePoint.Client.Folder
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities.FileTree
Imports pelnevio.Common.Utilities

Namespace SharePoint

    Public Class SharepointTreeProvider
        Inherits UriTreeProviderBase

        Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger())
        Private _RootUri As Uri
        ''' <summary>
        ''' Empty means no folder lookup has happened yet; GetFolder sets it once and later calls
        ''' leave it unchanged.
        ''' </summary>
        Private _RootFolderName As String = ""
        Private _Context As ClientContext
        Private _WebContext As Web
        Private _Config As SharepointConfiguration
        Private _TaskFactory As TaskFactory

        Sub New(config As SharepointConfiguration, taskfactory As TaskFactory)
            _Config = config
            _TaskFactory = taskfactory
            Messenger = GalaSoft.MvvmLight.Messaging.Messenger.Default
        End Sub

        Public Overrides Function InitAsync() As Task
            _RootUri = New Uri(_Config.Uri)
            _Context = New ClientContext(_RootUri)
            _Context.Credentials = _Config.Authenticator.GetCredentials
            _WebContext = _Context.Web
            Load(_WebContext)
            Return ExecuteQueryAsync()
        End Function

        Private ReadOnly Property WebContext As Web
            Get
                If _WebContext Is Nothing Then Throw New Exception("Not Initialized")
                Return _WebContext
            End Get
        End Property


        Private Function ExecuteQueryAsync() As Task
            ' Copies the field to a local so the lambda captures the context current at call time
            ' instead of reading the field later.
            Dim context = _Context
            ' Everything queued with Load or a change before this call is sent in this one
            ' ExecuteQueryRetry round trip.
            Return _TaskFactory.StartNew(Sub() context.ExecuteQueryRetry())
        End Function

        Private Function EnsureFolderPathAsync(path As String) As Task(Of Folder)
            Return _TaskFactory.StartNew(Function() WebContext.EnsureFolderPath(path))
        End Function

        Private Sub Load(Of T As ClientObject)(obj As T)
            _Context.Load(obj)
        End Sub

        Private Function GetFile(uri As Uri) As File
            Return WebContext.GetFileByServerRelativeUrl(uri.AbsolutePath)
        End Function


        Private Function GetFileInfo(path As String) As FileCreationInformation
            Dim Info As New FileCreationInformation
            ' The whole file is read into memory, and its bare name becomes the URL relative to
            ' the target folder.
            Dim Bytes = System.IO.File.ReadAllBytes(path)
            Info.ContentStream = New IO.MemoryStream(Bytes)
            Info.Url = IO.Path.GetFileName(path)
            Return Info
        End Function

        Private Async Function GetFolder(uri As Uri) As Task(Of Folder)
            Dim relpath = uri.AbsolutePath
            ' Strips the root path prefix, so root /sites/a and URI /sites/a/Docs give /Docs.
            If relpath.StartsWith(_RootUri.AbsolutePath) Then relpath = relpath.Substring(_RootUri.AbsolutePath.Length)
            If _RootFolderName = "" Then
                _RootFolderName = relpath
                Dim Folder = Await EnsureFolderPathAsync(_RootFolderName)
                Load(Folder)
                For Each f In _Config.RootFolders
                    ' Configured root folders are joined to the root path with a backslash.
                    Dim FolderFolder = Await EnsureFolderPathAsync(_RootFolderName & "\" & f)
                    Load(FolderFolder)
                Next
            End If
            ' Looks up the full absolute path, not the stripped relative one.
            Return WebContext.GetFolderByServerRelativeUrl(uri.AbsolutePath)
        End Function

#Region "Overrides"
        Protected Overrides Async Function _GetTempFileNameAsync(uri As UriInfo) As Task(Of String)
            Dim stream As ClientResult(Of IO.Stream) = Nothing
            Dim fn = ""

            Try
                If uri.NodeType = IFileNode.NodeTypes.File Then
                    Dim file = GetFile(uri.Uri)
                    If file IsNot Nothing Then
                        ' The stream's Value is only filled after the query runs, so it is read
                        ' after ExecuteQueryAsync.
                        stream = file.OpenBinaryStream
                        Load(file)
                        Await ExecuteQueryAsync()
                        ' The temp file keeps the remote extension.
                        fn = FileHelper.GetTempFilePath(System.IO.Path.GetExtension(file.Name))
                        Using stream2 = System.IO.File.Create(fn)
                            Await stream.Value.CopyToAsync(stream2)
                        End Using
                    End If
                End If
            Catch ex As Exception
                log.Error(ex, $"Sharepoint Download {uri}")
                ' Failures return an empty name, and so do non-file nodes, without any exception.
                fn = ""
            End Try

            Return fn
        End Function

        Public Overrides Async Function GetContentAsync(parentUri As Uri) As Task(Of IEnumerable(Of UriInfo))
            Try
                Dim FilesAndFolder = Await GetFolder(parentUri)
                Load(FilesAndFolder.Folders)
                Load(FilesAndFolder.Files)
                Await ExecuteQueryAsync()
                ' Folders come first, then files; each server-relative URL starts with a slash, so
                ' combining it with the root URI replaces the root's path.
                Return (From Folder In FilesAndFolder.Folders Select UriInfo.Folder(New Uri(_RootUri, Folder.ServerRelativeUrl))).Concat(
                    From File In FilesAndFolder.Files Select UriInfo.File(New Uri(_RootUri, File.ServerRelativeUrl)))
            Catch ex As Exception
                log.Error(ex, $"Sharepoint GetContent {parentUri}")
                ' Any error yields an empty listing rather than an exception.
                Return System.Linq.Enumerable.Empty(Of UriInfo)()
            End Try

        End Function

        Public Overrides Async Function _MoveUriAsync(sourceUri As Uri, targetUri As Uri) As Task(Of Boolean)
            log.Debug($"SharepointProvider is Moving {sourceUri} to {targetUri}")
            Dim File = GetFile(sourceUri)
            Load(File)

            Dim folFol = (New Uri(targetUri, ".")).ToString.Replace(_Config.Uri.ToString, "")
            Await EnsureFolderPathAsync(folFol.Remove(folFol.Length - 1, 1))
            ' The configured AssertMoveUri maps the target before the move, and
            ' MoveOperations.None requests no extra move options.
            File.MoveTo(_Config.AssertMoveUri.Invoke(targetUri).AbsolutePath, MoveOperations.None)
            Await ExecuteQueryAsync()
            ' Unlike delete, errors here are not caught and reach the caller.
            Return True
        End Function

        Public Overrides Async Function RenameNodeAsync(uri As Uri, newName As String) As Task(Of String)
            Dim File = GetFile(uri)
            Load(File)

            File.MoveTo(UriHelper.Rename(uri, newName).AbsolutePath, MoveOperations.None)

            Await ExecuteQueryAsync()
            ' Returns the requested name, not one read back from the server.
            Return newName
        End Function

        Public Overrides Async Function _DeleteUriAsync(targetUri As Uri) As Task(Of Boolean)
            Try
                Dim File = GetFile(targetUri)
                Load(File)

                File.DeleteObject()
                Await ExecuteQueryAsync()
                Return True
            Catch ex As Exception
                log.Error(ex, $"Sharepoint Delete {targetUri}")
                Return False
            End Try

        End Function

        Public Overrides Async Function _InsertFilesAsync(pathlist As IEnumerable(Of String), uri As Uri) As Task(Of Integer)
            Dim Folder = Await GetFolder(uri)
            Dim i = 0
            ' The count covers files queued here; all uploads go in the single query below, so a
            ' failure there throws instead of returning a partial count.
            For Each f As FileCreationInformation In From Path In pathlist Select GetFileInfo(Path)
                Folder.Files.Add(f)
                i += 1
            Next

            Await ExecuteQueryAsync()
            Return i
        End Function

#End Region

    End Class
End Namespace
