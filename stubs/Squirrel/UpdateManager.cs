// Replacement for Squirrel.Windows' UpdateManager (Squirrel is not served): the members that
// 018 DesktopUpdateManager and 007 (Application.Restart, UpdateProgress) call, written from those
// callers. It works over a releases feed: a RELEASES file (lines "SHA1 FILENAME SIZE") and the
// package files it names, in a folder or at an http(s) address (e.g. a static file server on
// 127.0.0.1). The installed version is the running program's assembly version; the program runs
// from <install>/<folder>, packages are downloaded to <install>/packages, and applying unpacks the
// files under lib/<framework>/ of the newest package into <install>/app-<version>, beside the
// current version. RestartApp starts the newest app-<version> copy of the program.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Reflection;
using System.Text;
using System.Threading.Tasks;

namespace Squirrel
{
    public sealed class UpdateManager : IDisposable
    {
        readonly string _feed;

        /// <param name="urlOrPath">The feed: a folder, or an http(s) address, holding RELEASES and the packages.</param>
        public UpdateManager(string urlOrPath)
        {
            if (string.IsNullOrWhiteSpace(urlOrPath)) throw new ArgumentException("No update feed given", nameof(urlOrPath));
            _feed = urlOrPath.Trim().TrimEnd('/', '\\');
        }

        bool IsHttp => _feed.StartsWith("http://", StringComparison.OrdinalIgnoreCase) || _feed.StartsWith("https://", StringComparison.OrdinalIgnoreCase);

        /// <summary>Reads the feed and compares its newest release with the running program's version.</summary>
        /// <param name="ignoreDeltaUpdates">Delta packages are never used here, so this changes nothing.</param>
        public Task<UpdateInfo> CheckForUpdate(bool ignoreDeltaUpdates = false, Action<int> progress = null)
        {
            return Task.Run(() =>
            {
                progress?.Invoke(0);
                string text;
                if (IsHttp)
                    using (var client = new WebClient { Encoding = Encoding.UTF8 }) text = client.DownloadString(_feed + "/RELEASES");
                else
                    text = File.ReadAllText(Path.Combine(_feed, "RELEASES"));
                var releases = ReleaseEntry.ParseReleaseFile(text);
                if (releases.Count == 0) throw new InvalidDataException("The feed " + _feed + " lists no release");

                var installed = new ReleaseEntry(InstalledVersion());
                var newest = releases.OrderBy(r => r.Version).Last();
                var info = newest.Version > installed.Version
                    ? new UpdateInfo(installed, newest, new List<ReleaseEntry> { newest })
                    : new UpdateInfo(installed, installed, new List<ReleaseEntry>());
                progress?.Invoke(100);
                return info;
            });
        }

        /// <summary>Fetches each release's package into the packages folder and checks its size and SHA1.</summary>
        public Task DownloadReleases(IEnumerable<ReleaseEntry> releasesToDownload, Action<int> progress = null)
        {
            return Task.Run(() =>
            {
                var releases = releasesToDownload.ToList();
                Directory.CreateDirectory(PackagesFolder);
                progress?.Invoke(0);
                for (int i = 0; i < releases.Count; i++)
                {
                    var release = releases[i];
                    var target = Path.Combine(PackagesFolder, release.Filename);
                    if (!(File.Exists(target) && release.IsContentOf(target)))
                    {
                        var partial = target + ".partial";
                        if (IsHttp)
                            using (var client = new WebClient()) client.DownloadFile(_feed + "/" + Uri.EscapeDataString(release.Filename), partial);
                        else
                            File.Copy(Path.Combine(_feed, release.Filename), partial, true);
                        if (!release.IsContentOf(partial))
                        {
                            File.Delete(partial);
                            throw new InvalidDataException(release.Filename + " from " + _feed + " does not match the size and SHA1 in RELEASES");
                        }
                        if (File.Exists(target)) File.Delete(target);
                        File.Move(partial, target);
                    }
                    progress?.Invoke((i + 1) * 100 / releases.Count);
                }
                if (releases.Count == 0) progress?.Invoke(100);
            });
        }

        /// <summary>Unpacks the newest downloaded release into app-&lt;version&gt; and returns that folder.</summary>
        public Task<string> ApplyReleases(UpdateInfo updateInfo, Action<int> progress = null)
        {
            return Task.Run(() =>
            {
                progress?.Invoke(0);
                var release = updateInfo.ReleasesToApply.OrderBy(r => r.Version).LastOrDefault();
                if (release == null)
                {
                    progress?.Invoke(100);
                    return ProgramFolder;
                }
                var package = Path.Combine(PackagesFolder, release.Filename);
                if (!File.Exists(package)) throw new FileNotFoundException("The release has not been downloaded", package);

                var target = Path.Combine(InstallFolder, "app-" + release.Version);
                var partial = target + ".partial";
                if (Directory.Exists(partial)) Directory.Delete(partial, true);
                using (var zip = ZipFile.OpenRead(package))
                {
                    // lib/<framework>/<path>: the program's files in a package
                    var files = zip.Entries
                        .Select(e => new { Entry = e, Parts = e.FullName.Replace('\\', '/').Split('/') })
                        .Where(f => f.Parts.Length > 2 && f.Parts[0].Equals("lib", StringComparison.OrdinalIgnoreCase) && f.Parts.Last().Length > 0)
                        .ToList();
                    if (files.Count == 0) throw new InvalidDataException(release.Filename + " holds no files under lib/");
                    for (int i = 0; i < files.Count; i++)
                    {
                        var dest = Path.GetFullPath(Path.Combine(partial, Path.Combine(files[i].Parts.Skip(2).ToArray())));
                        if (!dest.StartsWith(partial + Path.DirectorySeparatorChar)) throw new InvalidDataException("Bad path in " + release.Filename + ": " + files[i].Entry.FullName);
                        Directory.CreateDirectory(Path.GetDirectoryName(dest));
                        files[i].Entry.ExtractToFile(dest, true);
                        progress?.Invoke((i + 1) * 100 / files.Count);
                    }
                }
                if (Directory.Exists(target)) Directory.Delete(target, true);
                Directory.Move(partial, target);
                return target;
            });
        }

        /// <summary>Starts the newest installed copy of the program and ends this process.</summary>
        public static void RestartApp()
        {
            var program = NewestProgram();
            Process.Start(new ProcessStartInfo(program) { UseShellExecute = false, WorkingDirectory = Path.GetDirectoryName(program) });
            Environment.Exit(0);
        }

        /// <summary>Starts a helper that waits for this process to end, then starts the newest installed copy of the program.</summary>
        public static Task<Process> RestartAppWhenExited()
        {
            return Task.Run(() =>
            {
                var program = NewestProgram();
                var pid = Process.GetCurrentProcess().Id;
                var start = Environment.OSVersion.Platform == PlatformID.Win32NT
                    ? new ProcessStartInfo("powershell.exe", "-NoProfile -NonInteractive -WindowStyle Hidden -Command \"Wait-Process -Id " + pid + " -ErrorAction SilentlyContinue; Start-Process -FilePath '" + program.Replace("'", "''") + "'\"")
                    : new ProcessStartInfo("/bin/sh", "-c \"while kill -0 " + pid + " 2>/dev/null; do sleep 1; done; exec mono '" + program.Replace("'", "'\\''") + "'\"");
                start.UseShellExecute = false;
                start.CreateNoWindow = true;
                return Process.Start(start);
            });
        }

        public void Dispose()
        {
            // Holds nothing open between calls.
        }

        static Assembly RunningProgram()
        {
            var entry = Assembly.GetEntryAssembly();
            if (entry != null) return entry;
            // A host that runs a program in an application domain of its own (a test runner) names
            // the domain after the program's assembly.
            var name = AppDomain.CurrentDomain.FriendlyName;
            return AppDomain.CurrentDomain.GetAssemblies().FirstOrDefault(a => a.GetName().Name == name)
                ?? throw new InvalidOperationException("The running program is unknown, so is its version");
        }

        static SemanticVersion InstalledVersion() => new SemanticVersion(RunningProgram().GetName().Version);

        static string ProgramFolder => Path.GetFullPath(AppDomain.CurrentDomain.BaseDirectory).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar);

        static string InstallFolder => Path.GetDirectoryName(ProgramFolder);

        static string PackagesFolder => Path.Combine(InstallFolder, "packages");

        static string NewestProgram()
        {
            var fileName = Path.GetFileName(RunningProgram().Location);
            var newest = Directory.GetDirectories(InstallFolder, "app-*")
                .Select(d => new { Folder = d, Version = SemanticVersion.TryParse(Path.GetFileName(d).Substring(4)) })
                .Where(a => a.Version != null && File.Exists(Path.Combine(a.Folder, fileName)))
                .OrderBy(a => a.Version)
                .LastOrDefault();
            return newest != null && newest.Version > InstalledVersion()
                ? Path.Combine(newest.Folder, fileName)
                : Path.Combine(ProgramFolder, fileName);
        }
    }
}
