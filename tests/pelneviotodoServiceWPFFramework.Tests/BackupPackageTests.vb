Imports System.Net.Http
Imports ICSharpCode.SharpZipLib.Zip
Imports Newtonsoft.Json.Linq
Imports pelnevio.Common.DBAccess
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.Utilities.DBItemMessages
Imports pelnevio.Common.Utilities.Json
Imports pelnevio.todoService.DBAccess
Imports pelnevio.todoService.WPFFramework
Imports pelnevio.todoService.WPFFramework.ViewModel

''' <summary>
''' The encrypted backup package (FileEncryption.TextFilePackage with its BackupInfoFile), as the
''' database backup writes and the restore reads it.
''' </summary>
Public Class BackupPackageTests
    Implements IDisposable

    ''' <summary>
    ''' A unique folder per test instance, deleted recursively with all packages in Dispose.
    ''' </summary>
    Private ReadOnly _Folder As String = Path.Combine(Path.GetTempPath(), "dalviRexTests_" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(_Folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_Folder, True)
    End Sub

    Private Function SavePackage(password As String) As String
        Dim target = Path.Combine(_Folder, "backup.zip")
        ' With no third constructor argument, entries come back as <name>.txtenc, as the
        ' assertions below show.
        Dim package As New FileEncryption.TextFilePackage(password, target)
        package.Add("{""_DAT"":{""title"":""Dach""}}", "doc1")
        package.Add("zweites Dokument", "doc2")
        package.Save(New BackupInfoFile())
        Return target
    End Function

    <Fact>
    Public Sub PackageUnpacksWithItsPassword()
        Dim target = SavePackage("geheim-123")

        ' Unpack returns a dictionary from entry name to decrypted text.
        Dim texts = FileEncryption.TextFilePackage.FromFile(target, "geheim-123").Unpack()

        Assert.Equal(2, texts.Count)
        Assert.Equal("{""_DAT"":{""title"":""Dach""}}", texts("doc1.txtenc"))
        Assert.Equal("zweites Dokument", texts("doc2.txtenc"))
    End Sub

    <Fact>
    Public Sub PackageDoesNotUnpackWithAnotherPassword()
        Dim target = SavePackage("geheim-123")

        ' Opening with a wrong password does not fail. The failure shows only when Unpack reads
        ' the entries, as a ZipException.
        Dim package = FileEncryption.TextFilePackage.FromFile(target, "anderes-456")

        Assert.Throws(Of ZipException)(Function() package.Unpack())
    End Sub

    ''' <summary>
    ''' A record of the customer collection, its title under "_v".
    ''' </summary>
    Private Shared Function Record(documentID As String, title As String) As RawJSONDocument
        ' The document body is {"title":{"_v":title}}, and Info repeats the ID and definition with
        ' an empty Classes list.
        Dim r As New RawJSONDocument()
        r.SetDoc(New DocumentInfo(New DatabaseObjectIdentity With {.DocumentID = documentID, .DefinitionID = "test.Task"},
                                  New JObject(New JProperty("title", New JObject(New JProperty("_v", title))))) With {
                 .Info = New MetaInformationBase With {.DocumentID = documentID, .DefinitionID = "test.Task", .Classes = New List(Of String)}})
        Return r
    End Function

    ''' <summary>
    ''' DatabaseBackupView packs every document of a store; DatabaseRestoreView uploads the unpacked
    ''' documents into a new collection. Runs on the Cosmos DB stand-in (COSMOSDB_ENDPOINT,
    ''' COSMOSDB_KEY).
    ''' </summary>
    <Fact>
    Public Async Function BackupOfAStoreRestoresIntoANewCollection() As Task
        ' Endpoint discovery is off, so the client keeps to the endpoint given below.
        CosmosDBFactoryBase.ConnectionSetting.EnableEndpointDiscovery = False
        Dim connector As New CosmosDBMaster(If(Environment.GetEnvironmentVariable("COSMOSDB_ENDPOINT"), "https://127.0.0.1:8081/"),
                                            If(Environment.GetEnvironmentVariable("COSMOSDB_KEY"), "c3RhbmQtaW4tY29zbW9zLWRiLW1hc3Rlci1rZXktZm9yLXRlc3Rz")) With {
            .HttpHandler = New HttpClientHandler() With {.ServerCertificateCustomValidationCallback = Function(m, c, ch, e) True}}
        ' A new database name per run keeps repeated runs from sharing data.
        Dim database = "todo.backup-" & Guid.NewGuid().ToString("N")
        Await (Await connector.ServeClientAsync()).CreateDatabaseIfNotExistsAsync(New Microsoft.Azure.Documents.Database With {.Id = database})
        Dim source As New CustomerDB(New CustomerDB.Config With {.Connector = connector, .DatabaseName = database, .CollectionName = "todo-data"}, NoCache.Singleton, Nothing)
        Assert.True(Await source.CreateNewAsync())
        ' Signing in with a fresh user name happens before the first save.
        CosmosDBBase.SignIn("test-accesspoint", "user-" & Guid.NewGuid().ToString("N"), "test-client")
        Dim ids = {Guid.NewGuid().ToString(), Guid.NewGuid().ToString()}
        For Each id In ids
            Assert.True((Await source.SaveAsync(Record(id, "Dach " & id))).Success)
        Next

        ' As SaveNowExecute: each document's text under its id, then the package with its info.
        Dim target = Path.Combine(_Folder, "backup.zip")
        Dim package As New FileEncryption.TextFilePackage("geheim-123", target, "jsonenc")
        ' Every stored document is visited with its ID and body text. Each body goes into the
        ' package under its ID, and the returned lengths are not checked.
        Await source.ForAllDocumentsAsync(Of Long)(Function(docID As String, body As String)
                                                       package.Add(body, docID)
                                                       Return Task.FromResult(CLng(body.Length))
                                                   End Function)
        ' The package uses the "jsonenc" extension, but the restore below only reads Values, so
        ' entry names do not matter there.
        package.Save(New BackupInfoFile())

        ' As StartUpload: the target collection is made, then each unpacked document is uploaded.
        Dim restored As New CustomerDB(New CustomerDB.Config With {.Connector = connector, .DatabaseName = database, .CollectionName = "todo-restored"}, NoCache.Singleton, Nothing)
        Assert.True(Await restored.CreateNewAsync(-1))
        For Each body In FileEncryption.TextFilePackage.FromFile(target, "geheim-123").Unpack().Values
            ' Each upload must return 201, the HTTP status for a created resource.
            Assert.Equal(201, Await New DatabaseRestoreView.DocWrapper(JObject.Parse(body)).UploadToAsync(restored))
        Next

        For Each id In ids
            ' Only the DocumentID is given for the lookup, and the title is read back from its
            ' "_v" node.
            Dim doc = Await restored.LoadAsync(New DatabaseObjectIdentity With {.DocumentID = id})
            Assert.Equal("Dach " & id, doc.Data("title")("_v").Value(Of String)())
        Next
    End Function

    <Fact>
    Public Sub FileWithoutPackageInfoIsNoBackup()
        Dim target = Path.Combine(_Folder, "other.zip")
        ' Plain text with no archive in it: FromFile must refuse it with an ArgumentException.
        File.WriteAllText(target, "kein Archiv")

        Assert.Throws(Of ArgumentException)(Function() FileEncryption.TextFilePackage.FromFile(target, "geheim-123"))
    End Sub
End Class
