' Exposes a SharePoint site's folders and files as a URI tree by mapping tree operations onto
' client object model calls. Each operation queues requests (loads, adds, moves) on one shared
' ClientContext and then sends them as a single batch through ExecuteQueryAsync. That method runs
' the blocking ExecuteQuery on a scheduler that allows one task at a time, so batches go out one
' after another. InitAsync loads the Web object. Deleting and renaming throw
' NotImplementedException.
Imports System.IO
Imports pelnevio.Common.Utilities.FileTree
Imports pelnevio.todoService

Imports Microsoft.SharePoint.Client

Imports T = System.Threading.Tasks

Namespace SharePoint
    Public Class SharepointProvider
        Inherits UriTreeProviderBase

        Dim _RootUri As Uri
        Dim _RootFolderName As String
        Dim _Context As ClientContext
        Dim _WebContext As Web
        Dim _Authenticator As ISharepointAuthenticator
        Dim _Schedule As T.ConstrainedTaskScheduler


        Sub New(webUrl As Uri, authenticator As ISharepointAuthenticator)
            _Authenticator = authenticator
            _RootUri = webUrl

            ' A limit of one task means queued ExecuteQuery calls on the shared context run one at
            ' a time.
            _Schedule = New T.ConstrainedTaskScheduler With {.MaximumTaskCount = 1}

            _Context = New ClientContext(_RootUri)
            _Context.Credentials = _Authenticator.GetCredentials

            _WebContext = _Context.Web

            Messenger = GalaSoft.MvvmLight.Messaging.Messenger.Default

        End Sub

        Public Overrides Function InitAsync() As T.Task
            Load(_WebContext)

            ' Sends the queued Web load with the context's own async query rather than the
            ' scheduled wrapper.
            Return _Context.ExecuteQueryAsync
        End Function

        Public Shared Function GetProvider(uri As String, user As String, password As String) As SharepointProvider
            Return New SharepointProvider(New Uri(uri), New PlainAuthenticator(user, password))

        End Function

        Private ReadOnly Property WebContext As Web
            Get
                If _WebContext Is Nothing Then Throw New Exception("Not Initialized")
                Return _WebContext
            End Get
        End Property

        Private Function ExecuteQueryAsync() As T.Task
            Dim fac = New T.TaskFactory(_Schedule)
            ' Sends every request registered since the last query (Load, Files.Add, MoveTo) in one
            ' round trip.
            Return fac.StartNew(Sub() _Context.ExecuteQuery())
        End Function

        Private Sub Load(Of T As ClientObject)(obj As T)
            _Context.Load(obj)
        End Sub

        Private Function GetFolder(uri As Uri) As Folder

            Return WebContext.GetFolderByServerRelativeUrl(uri.AbsolutePath)
        End Function

        Private Function GetFile(uri As Uri) As Microsoft.SharePoint.Client.File

            Return WebContext.GetFileByServerRelativeUrl(uri.AbsolutePath)
        End Function

        Public Overrides Function _DeleteUriAsync(targetUri As Uri) As T.Task(Of Boolean)
            Throw New NotImplementedException
        End Function

        Private Function GetFileInfo(path As String) As FileCreationInformation

            Dim out = New FileCreationInformation
            ' The whole local file is read into memory before it is uploaded.
            Dim str = IO.File.ReadAllBytes(path)
            out.ContentStream = New MemoryStream(str)

            ' The upload is named by the local file name only, so C:\tmp\report.docx becomes
            ' report.docx in the target folder.
            out.Url = IO.Path.GetFileName(path)

            Return out
        End Function

        Public Overrides Function RenameNodeAsync(uri As Uri, newName As String) As T.Task(Of String)
            Throw New NotImplementedException
        End Function


        Public Overrides Async Function GetContentAsync(parentUri As Uri) As T.Task(Of IEnumerable(Of UriInfo))

            Dim f = GetFolder(parentUri)
            Load(f.Folders)
            Load(f.Files)

            Await ExecuteQueryAsync()

            Return f.Folders.Select(Function(Folder) UriInfo.Folder(New Uri(_RootUri, Folder.ServerRelativeUrl))) _
              .Concat(f.Files.Select(Function(File) UriInfo.File(New Uri(_RootUri, File.ServerRelativeUrl))))


        End Function

        Public Overrides Async Function _MoveUriAsync(sourceUri As Uri, targetUri As Uri) As T.Task(Of Boolean)

            Dim f = GetFile(sourceUri)
            Load(f)
            ' The move only happens when the query runs, and a failure shows up as an exception
            ' from the awaited task.
            f.MoveTo(targetUri.AbsolutePath, MoveOperations.None)
            Await ExecuteQueryAsync()
            Return True

        End Function

        Public Overrides Async Function _InsertFilesAsync(pathlist As IEnumerable(Of String), uri As Uri) As T.Task(Of Integer)
            Dim f = GetFolder(uri)

            ' Select is lazy, so each local file is read as the loop reaches it.
            Dim files = pathList.Select(AddressOf GetFileInfo)
            Dim i = 0

            For Each f0 In files
                f.Files.Add(f0)
                i += 1
            Next
            ' All queued uploads go out together, and the count returned is the number queued.
            Await ExecuteQueryAsync()


            Return i

        End Function

    End Class

End Namespace
