Imports ICSharpCode.SharpZipLib.Zip
Imports pelnevio.todoService.WPFFramework

''' <summary>
''' The encrypted backup package (FileEncryption.TextFilePackage with its BackupInfoFile), as the
''' database backup writes and the restore reads it.
''' </summary>
Public Class BackupPackageTests
    Implements IDisposable

    Private ReadOnly _Folder As String = Path.Combine(Path.GetTempPath(), "dalviRexTests_" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(_Folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_Folder, True)
    End Sub

    Private Function SavePackage(password As String) As String
        Dim target = Path.Combine(_Folder, "backup.zip")
        Dim package As New FileEncryption.TextFilePackage(password, target)
        package.Add("{""_DAT"":{""title"":""Dach""}}", "doc1")
        package.Add("zweites Dokument", "doc2")
        package.Save(New BackupInfoFile())
        Return target
    End Function

    <Fact>
    Public Sub PackageUnpacksWithItsPassword()
        Dim target = SavePackage("geheim-123")

        Dim texts = FileEncryption.TextFilePackage.FromFile(target, "geheim-123").Unpack()

        Assert.Equal(2, texts.Count)
        Assert.Equal("{""_DAT"":{""title"":""Dach""}}", texts("doc1.txtenc"))
        Assert.Equal("zweites Dokument", texts("doc2.txtenc"))
    End Sub

    <Fact>
    Public Sub PackageDoesNotUnpackWithAnotherPassword()
        Dim target = SavePackage("geheim-123")

        Dim package = FileEncryption.TextFilePackage.FromFile(target, "anderes-456")

        Assert.Throws(Of ZipException)(Function() package.Unpack())
    End Sub

    <Fact>
    Public Sub FileWithoutPackageInfoIsNoBackup()
        Dim target = Path.Combine(_Folder, "other.zip")
        File.WriteAllText(target, "kein Archiv")

        Assert.Throws(Of ArgumentException)(Function() FileEncryption.TextFilePackage.FromFile(target, "geheim-123"))
    End Sub
End Class
