' 018 DesktopUpdateManager against a releases feed folder made by each test, through the Squirrel
' replacement (stubs/Squirrel). The running program is this test assembly (the test runner's
' domain is named after it), so the installed version is its version and the install folder is
' the parent of the output folder, where applying leaves app-<version> beside it.
Public Class DesktopUpdateManagerTests
    Implements IDisposable

    ''' <summary>
    ''' Publish writes versions as Major.Minor.Build, so the assembly's Build number plays the patch
    ''' part.
    ''' </summary>
    Private Shared ReadOnly Installed As Version = GetType(DesktopUpdateManagerTests).Assembly.GetName().Version
    ''' <summary>
    ''' BaseDirectory ends in a separator, and trimming it first makes GetDirectoryName return the
    ''' parent. For example, "C:\t\bin\" becomes "C:\t\bin", whose parent is "C:\t".
    ''' </summary>
    Private Shared ReadOnly InstallFolder As String = Path.GetDirectoryName(AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar))
    ''' <summary>
    ''' Each test instance gets its own folder, so feeds of different tests never share a RELEASES
    ''' file.
    ''' </summary>
    Private ReadOnly FeedFolder As String = Path.Combine(Path.GetTempPath(), "todo-feed-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(FeedFolder)
        ' Cleaning at construction as well as in Dispose means app-* folders left by an earlier
        ' aborted run cannot affect this test.
        CleanInstallFolder()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(FeedFolder, True)
        CleanInstallFolder()
    End Sub

    Private Shared Sub CleanInstallFolder()
        ' Every app-* folder under InstallFolder is deleted, plus the packages folder. The Where
        ' filter drops the packages path when it does not exist, so Directory.Delete is only
        ' called on existing folders.
        For Each folder In Directory.GetDirectories(InstallFolder, "app-*").Append(Path.Combine(InstallFolder, "packages")).Where(AddressOf Directory.Exists)
            Directory.Delete(folder, True)
        Next
    End Sub

    ''' <summary>Puts todo-&lt;version&gt;-full.nupkg (lib/net48/version.txt) in the feed and lists it in RELEASES.</summary>
    Private Function Publish(major As Integer, minor As Integer, patch As Integer) As String
        Dim version = $"{major}.{minor}.{patch}"
        Dim pkg = Path.Combine(FeedFolder, $"todo-{version}-full.nupkg")
        ' The package is a zip with one entry holding the version text. The writer is disposed
        ' before the archive, so the entry is complete when the zip is closed.
        Using zip = ZipFile.Open(pkg, ZipArchiveMode.Create), writer As New StreamWriter(zip.CreateEntry("lib/net48/version.txt").Open())
            writer.Write(version)
        End Using
        Dim sha As String
        ' The hash is written as lowercase hex, two characters per byte.
        Using stream = File.OpenRead(pkg), hash = Security.Cryptography.SHA1.Create()
            sha = String.Concat(hash.ComputeHash(stream).Select(Function(b) b.ToString("x2")))
        End Using
        ' One line per package: hash, file name, size in bytes, then a line feed. Repeated Publish
        ' calls add lines, so the feed can list several releases.
        File.AppendAllText(Path.Combine(FeedFolder, "RELEASES"), $"{sha} {Path.GetFileName(pkg)} {New FileInfo(pkg).Length}" & vbLf)
        Return version
    End Function

    <Fact>
    Public Async Function NoNewerRelease_NoUpdate() As Task
        ' A release equal to the installed version gives NoUpdate and leaves the manager Idle.
        Publish(Installed.Major, Installed.Minor, Installed.Build)
        Dim manager As New DesktopUpdateManager(FeedFolder)

        Assert.Equal(DesktopUpdateManager.UpdateSeverity.NoUpdate, Await manager.CheckUpdateAvailability())
        Assert.Equal(DesktopUpdateManager.UpdaterStates.Idle, manager.Status)
    End Function

    <Theory>
    <InlineData(0, 0, 1, DesktopUpdateManager.UpdateSeverity.PatchUpdate)>
    <InlineData(0, 1, 0, DesktopUpdateManager.UpdateSeverity.MinorUpdate)>
    <InlineData(1, 0, 0, DesktopUpdateManager.UpdateSeverity.MajorUpdate)>
    Public Async Function NewerRelease_GivesItsSeverity(major As Integer, minor As Integer, patch As Integer, expected As DesktopUpdateManager.UpdateSeverity) As Task
        ' One part is raised and the lower parts are zeroed. With 1.2.3 installed, the row (0,1,0)
        ' publishes 1.3.0 and (1,0,0) publishes 2.0.0.
        Publish(Installed.Major + major, If(major > 0, 0, Installed.Minor + minor), If(major + minor > 0, 0, Installed.Build + patch))
        Dim manager As New DesktopUpdateManager(FeedFolder)

        Assert.Equal(expected, Await manager.CheckUpdateAvailability())
    End Function

    <Fact>
    Public Async Function UnreachableFeed_FailedToCheck() As Task
        ' Port 0 lets the system pick a free port. The listener is stopped at once, so nothing
        ' from this test answers there and the check must fail.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        Dim manager As New DesktopUpdateManager($"http://127.0.0.1:{port}/win/stable")

        Assert.Equal(DesktopUpdateManager.UpdateSeverity.FailedToCheck, Await manager.CheckUpdateAvailability())
        ' A failed check leaves the manager in the Faulty state as well as returning
        ' FailedToCheck.
        Assert.Equal(DesktopUpdateManager.UpdaterStates.Faulty, manager.Status)
    End Function

    <Fact>
    Public Async Function DownloadAndApply_ReportsProgress_LeavesNewVersionBesideCurrent() As Task
        Dim version = Publish(Installed.Major, Installed.Minor, Installed.Build + 1)
        Dim manager As New DesktopUpdateManager(FeedFolder)
        Await manager.CheckUpdateAvailability()
        Dim progress As New List(Of Integer)
        Dim states As New List(Of DesktopUpdateManager.UpdaterStates)
        ' PropertyChanged may be raised from other threads, so both lists are filled under one
        ' lock.
        AddHandler manager.PropertyChanged, Sub(s, e)
                                                SyncLock progress
                                                    If e.PropertyName = "CurrentProgress" Then progress.Add(manager.CurrentProgress)
                                                    If e.PropertyName = "Status" Then states.Add(manager.Status)
                                                End SyncLock
                                            End Sub

        Assert.True(Await manager.DownloadAndApplyUpdate())

        ' Exact equality means no other Status change is raised during the call: Downloading, then
        ' Applying, then Ready.
        Assert.Equal(New List(Of DesktopUpdateManager.UpdaterStates) From {DesktopUpdateManager.UpdaterStates.Downloading, DesktopUpdateManager.UpdaterStates.Applying, DesktopUpdateManager.UpdaterStates.Ready}, states)
        Assert.True(manager.ReportingProgress)
        Assert.Contains(100, progress)
        ' The entry's lib/net48 prefix is gone: version.txt sits directly in app-<version> beside
        ' the test's output folder.
        Assert.Equal(version, File.ReadAllText(Path.Combine(InstallFolder, "app-" & version, "version.txt")))
    End Function

    ''' <summary>
    ''' As 007 does: the handler downloads and applies each found update. A failing feed, a patch and
    ''' then a major release each raise the event once.
    ''' </summary>
    <Fact>
    Public Async Function PeriodicCheck_RaisesEventOncePerChange() As Task
        Dim manager As New DesktopUpdateManager(FeedFolder)
        Dim raised As New List(Of DesktopUpdateManager.UpdateSeverity)
        ' The handler starts DownloadAndApplyUpdate without awaiting it. Each found update is
        ' applied while checking goes on, and the next release then counts as a change again.
        AddHandler manager.UpdateAvailabilityChanged, Sub(s, e)
                                                          SyncLock raised
                                                              raised.Add(e.Severity)
                                                          End SyncLock
                                                          If e.Severity > DesktopUpdateManager.UpdateSeverity.NoUpdate Then manager.DownloadAndApplyUpdate(0)
                                                      End Sub
        Dim expected As New List(Of DesktopUpdateManager.UpdateSeverity)
        ' Each call appends the awaited severity, waits up to ten seconds for raised to catch up,
        ' then waits longer so that any duplicate raise would show, and only then compares whole
        ' lists.
        Dim expectOnce = Async Function(severity As DesktopUpdateManager.UpdateSeverity) As Task
                             expected.Add(severity)
                             Dim deadline = Date.UtcNow.AddSeconds(10)
                             Do While raised.Count < expected.Count AndAlso Date.UtcNow < deadline
                                 Await Task.Delay(20)
                             Loop
                             Await Task.Delay(600) ' ten more checks
                             SyncLock raised
                                 Assert.Equal(expected, raised)
                             End SyncLock
                         End Function
        manager.StartCheckingForUpdates(0.001) ' 60 ms
        Try
            Await expectOnce(DesktopUpdateManager.UpdateSeverity.FailedToCheck) ' the feed has no RELEASES yet
            ' After this patch is applied, a further patch alone would not be new. A major release
            ' is published next so that a third distinct change occurs.
            Publish(Installed.Major, Installed.Minor, Installed.Build + 1)
            Await expectOnce(DesktopUpdateManager.UpdateSeverity.PatchUpdate)
            Publish(Installed.Major + 1, 0, 0)
            Await expectOnce(DesktopUpdateManager.UpdateSeverity.MajorUpdate)
        Finally
            ' Stopping sits in Finally so checking ends even when an assertion fails, before
            ' Dispose deletes the feed.
            manager.StopCheckingForUpdates()
        End Try
    End Function
End Class
