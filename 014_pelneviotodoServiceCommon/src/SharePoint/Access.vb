' Connects to a SharePoint document library through the client object model, with credentials
' supplied by interchangeable authenticators. DocumentContext takes a site URL, a list title and
' an authenticator. LoadRootFolderAsync queues loads of the library's root folder, subfolders and
' files and runs them in one ExecuteQueryAsync round trip, so it must be awaited before Folder is
' read. TestAsync follows this path.
Imports System.Net
Imports System.Security
Imports Microsoft.SharePoint.Client

Namespace SharePoint

    Public Module Access
        Public Async Function TestAsync() As Task
            Using ctx As New DocumentContext("https://customer-tenant.example/sites/datenimport_todo", "Dokumente", New DummyAuthenticator)
                ' The await is needed before enumerating, because the client object model fills
                ' Folders only once the query has run.
                Await ctx.LoadRootFolderAsync
                For Each f In ctx.Folder.Folders
                Next
            End Using

        End Function

    End Module

    Public Class PlainAuthenticator
        Implements ISharepointAuthenticator

        Private _SecureString As SecureString
        Private _User As String

        ''' <summary>
        ''' The password is copied character by character into a SecureString, and because pw is
        ''' ByRef the caller's variable is overwritten afterwards.
        ''' </summary>
        Public Sub New(ByVal user As String, ByRef pw As String)
            _SecureString = New SecureString()
            _User = user
            For Each c As Char In pw
                _SecureString.AppendChar(c)
            Next
            pw = ""
        End Sub

        ''' <summary>
        ''' Each call wraps the stored user and SecureString in a new SharePoint Online credential
        ''' object.
        ''' </summary>
        Public Function GetCredentials() As ICredentials Implements ISharepointAuthenticator.GetCredentials
            Return New SharePointOnlineCredentials(_User, _SecureString)
        End Function
    End Class

    Public Class DummyAuthenticator
        Implements ISharepointAuthenticator

        ''' <summary>
        ''' Builds a fresh SecureString and credential object from fixed values on every call.
        ''' </summary>
        Public Function GetCredentials() As ICredentials Implements ISharepointAuthenticator.GetCredentials
            Dim ss As New SecureString()
            Dim sss = "<password>"
            For Each c As Char In sss
                ss.AppendChar(c)
            Next
            Return New SharePointOnlineCredentials("todoservice@customer.example", ss)
        End Function
    End Class

    Public Class DocumentContext
        Inherits ClientContext
        Private _WebContext As Web
        Private _FolderName As String
        Private _DocumentsFolder As List
        Private _Folder As Folder

        ''' <summary>
        ''' Credentials are taken from the authenticator once, here. The Web load is only queued,
        ''' and nothing reaches the server until a query is executed.
        ''' </summary>
        Public Sub New(webFullUrl As String, folderName As String, authenticator As ISharepointAuthenticator)
            MyBase.New(webFullUrl)
            _FolderName = folderName
            Credentials = authenticator.GetCredentials
            _WebContext = Web
            MyBase.Load(Web)
        End Sub

        Public Function LoadRootFolderAsync() As Task
            ' The list and its root folder are resolved only on the first call. Later calls reuse
            ' them and just queue the loads again, which refreshes the subfolders and files.
            If _DocumentsFolder Is Nothing Then
                MyBase.Load(_WebContext)
                _DocumentsFolder = _WebContext.Lists.GetByTitle(_FolderName)
                _DocumentsFolder.EnableFolderCreation = True
                _Folder = _DocumentsFolder.RootFolder
            End If
            MyBase.Load(_DocumentsFolder.RootFolder)
            MyBase.Load(_DocumentsFolder.RootFolder.Folders)
            MyBase.Load(_DocumentsFolder.RootFolder.Files)
            ' Folder, Folders and Files hold server data only after this task completes.
            Return ExecuteQueryAsync
        End Function

        ''' <summary>
        ''' Holds Nothing before the first LoadRootFolderAsync call, and its contents can be used
        ''' only after that call's task has finished.
        ''' </summary>
        Public ReadOnly Property Folder As Folder
            Get
                Return _Folder
            End Get

        End Property

    End Class
End Namespace
