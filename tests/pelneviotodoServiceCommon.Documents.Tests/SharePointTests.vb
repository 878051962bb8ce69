Imports Microsoft.SharePoint.Client
Imports pelnevio.Common.Utilities.FileTree
Imports pelnevio.todoService.Common.SharePoint

''' <summary>The SharePoint explorer's provider over the CSOM replacement's local folder tree.</summary>
Public Class SharePointTests
    Implements IDisposable

    ''' <summary>
    ''' The host and path segments of this URL match the folder chain the constructor builds under
    ''' LocalRoot.
    ''' </summary>
    Private Const Site As String = "https://customer-tenant.example/sites/datenimport_todo"
    Private ReadOnly _Root As String = Path.Combine(Path.GetTempPath(), "sp-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _Library As String

    ''' <summary>
    ''' xUnit creates a new instance for each test, so each test gets its own root. LocalRoot is set
    ''' again every time.
    ''' </summary>
    Public Sub New()
        SharePointSettings.LocalRoot = _Root
        _Library = Path.Combine(_Root, "customer-tenant.example", "sites", "datenimport_todo", "Dokumente")
        Directory.CreateDirectory(Path.Combine(_Library, "Eingang"))
        Directory.CreateDirectory(Path.Combine(_Library, "Archiv"))
        IO.File.WriteAllText(Path.Combine(_Library, "liste.csv"), "a;b")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Deletes the whole tree, including the uploaded copy. The local source file in the temp
        ' folder is left in place.
        Directory.Delete(_Root, True)
    End Sub

    <Fact>
    Public Async Function ListsAndUploadsIntoLibrary() As Task
        Dim provider = SharepointProvider.GetProvider(Site, "todoservice@customer.example", "secret")
        Await provider.InitAsync()

        Dim content = (Await provider.GetContentAsync(New Uri(Site & "/Dokumente"))).ToList()

        ' The entries are expected sorted by name, with folders and files mixed, and with full
        ' URLs below the library.
        Assert.Equal({Site & "/Dokumente/Archiv", Site & "/Dokumente/Eingang", Site & "/Dokumente/liste.csv"},
                     content.Select(Function(i) i.Uri.ToString()).ToArray())
        Assert.Equal({IFileNode.NodeTypes.Folder, IFileNode.NodeTypes.Folder, IFileNode.NodeTypes.File},
                     content.Select(Function(i) i.NodeType).ToArray())

        Dim local = Path.Combine(Path.GetTempPath(), "brief-" & Guid.NewGuid().ToString("N") & ".txt")
        IO.File.WriteAllText(local, "Brief")
        ' The return value counts the inserted files, and the file keeps its local name inside the
        ' target folder.
        Dim count = Await provider.InsertFilesAsync({local}, New Uri(Site & "/Dokumente/Eingang"))

        Assert.Equal(1, count)
        Assert.Equal("Brief", IO.File.ReadAllText(Path.Combine(_Library, "Eingang", Path.GetFileName(local))))
        Dim eingang = Await provider.GetContentAsync(New Uri(Site & "/Dokumente/Eingang"))
        ' Eingang was empty before the upload, so the uploaded file must be its only entry.
        Assert.Equal(Site & "/Dokumente/Eingang/" & Path.GetFileName(local), Assert.Single(eingang).Uri.ToString())
    End Function

End Class
