// Replacement for Squirrel.Windows' ReleaseEntry, UpdateInfo and the version type of
// ReleaseEntry.Version (Squirrel is not served): the members 018 DesktopUpdateManager reads.
// A release is one line of a feed's RELEASES file, "SHA1 FILENAME SIZE", whose file name is
// "<id>-<version>[-full].nupkg"; other lines (delta packages, blanks) are not releases here.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text.RegularExpressions;

namespace Squirrel
{
    /// <summary>A release version: major.minor.patch[.revision], compared by number.</summary>
    public sealed class SemanticVersion : IComparable<SemanticVersion>, IEquatable<SemanticVersion>
    {
        public SemanticVersion(Version version)
        {
            if (version == null) throw new ArgumentNullException(nameof(version));
            Version = new Version(version.Major, version.Minor, Math.Max(version.Build, 0), Math.Max(version.Revision, 0));
        }

        public Version Version { get; }

        internal static SemanticVersion TryParse(string text)
        {
            return System.Version.TryParse(text, out var v) && text.IndexOf('.') > 0 ? new SemanticVersion(v) : null;
        }

        public int CompareTo(SemanticVersion other) => other is null ? 1 : Version.CompareTo(other.Version);
        public bool Equals(SemanticVersion other) => !(other is null) && Version.Equals(other.Version);
        public override bool Equals(object obj) => Equals(obj as SemanticVersion);
        public override int GetHashCode() => Version.GetHashCode();
        public override string ToString() => Version.Revision > 0 ? Version.ToString(4) : Version.ToString(3);

        public static bool operator ==(SemanticVersion a, SemanticVersion b) => a is null ? b is null : a.Equals(b);
        public static bool operator !=(SemanticVersion a, SemanticVersion b) => !(a == b);
        public static bool operator >(SemanticVersion a, SemanticVersion b) => !(a is null) && a.CompareTo(b) > 0;
        public static bool operator <(SemanticVersion a, SemanticVersion b) => b > a;
    }

    /// <summary>One release of a feed, or the installed version (which has no package file).</summary>
    public sealed class ReleaseEntry
    {
        static readonly Regex FullPackage = new Regex(@"-(\d+(?:\.\d+){1,3})(?:-full)?\.nupkg$", RegexOptions.IgnoreCase);

        internal ReleaseEntry(SemanticVersion version, string filename = null, string sha1 = null, long filesize = 0)
        {
            Version = version;
            Filename = filename;
            SHA1 = sha1;
            Filesize = filesize;
        }

        public SemanticVersion Version { get; }
        internal string Filename { get; }
        internal string SHA1 { get; }
        internal long Filesize { get; }

        internal static List<ReleaseEntry> ParseReleaseFile(string text)
        {
            var releases = new List<ReleaseEntry>();
            foreach (var raw in text.Split('\r', '\n'))
            {
                var parts = raw.Trim('\uFEFF', ' ', '\t').Split(new[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries);
                if (parts.Length != 3 || !long.TryParse(parts[2], out var size)) continue;
                var match = FullPackage.Match(parts[1]);
                var version = match.Success ? SemanticVersion.TryParse(match.Groups[1].Value) : null;
                if (version == null || parts[1].IndexOfAny(new[] { '/', '\\' }) >= 0) continue;
                releases.Add(new ReleaseEntry(version, parts[1], parts[0], size));
            }
            return releases;
        }

        /// <summary>True when the file has this release's size and SHA1.</summary>
        internal bool IsContentOf(string path)
        {
            if (new FileInfo(path).Length != Filesize) return false;
            using (var sha = System.Security.Cryptography.SHA1.Create())
            using (var stream = File.OpenRead(path))
            {
                var hash = string.Concat(sha.ComputeHash(stream).Select(b => b.ToString("x2")));
                return string.Equals(hash, SHA1, StringComparison.OrdinalIgnoreCase);
            }
        }
    }

    /// <summary>The result of UpdateManager.CheckForUpdate.</summary>
    public sealed class UpdateInfo
    {
        internal UpdateInfo(ReleaseEntry installed, ReleaseEntry future, List<ReleaseEntry> toApply)
        {
            CurrentlyInstalledVersion = installed;
            FutureReleaseEntry = future;
            ReleasesToApply = toApply;
        }

        public ReleaseEntry CurrentlyInstalledVersion { get; }
        /// <summary>The newest release of the feed, or the installed version when the feed has nothing newer.</summary>
        public ReleaseEntry FutureReleaseEntry { get; }
        public List<ReleaseEntry> ReleasesToApply { get; }
    }
}
