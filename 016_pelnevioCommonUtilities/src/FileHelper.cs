/*
 * Provides file-system helpers for detecting directories, sanitising names, opening, copying and
 * deleting files, MD5 checksums and GUID-named temporary locations. The Try methods turn failures
 * into a false return, and TryOpen and TryCopy also log a warning. The nested TempDir and TempFile
 * classes build on GetTempPath and work out their path lazily the first time Path is read.
 */
using System;
using System.IO;
using System.Security.Cryptography;


namespace pelnevio.Common.Utilities
{
    public static class FileHelper
    {
        private static pelnevio.Common.Logging.LogService log = new pelnevio.Common.Logging.LogService(NLog.LogManager.GetCurrentClassLogger());

        public static bool IsDirectory(string path)
        {
            bool isDir;
            // Any failure, such as a missing path, counts as not a directory rather than
            // propagating.
            try
            {
                isDir = System.IO.File.GetAttributes(path).HasFlag(System.IO.FileAttributes.Directory);
            }
            catch (Exception ex)
            {
                isDir = false;
            }

            return isDir;
        }

        public static string GetSafeFilename(string @unsafe)
        {
            // Splitting on the invalid characters and joining with "_" replaces each one with an
            // underscore, so "a:b" becomes "a_b".
            return string.Join("_", @unsafe.Split(Path.GetInvalidFileNameChars()));
        }

        public static bool TryOpen(string sourcePath)
        {
            try
            {
                System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo(sourcePath));
            }
            catch (Exception ex)
            {
                log.Warn(ex, string.Format("Error opening {0}", sourcePath));
                return false;
            }

      return true;
    }

        public static bool TryCopy(string sourcePath, string targetPath)
        {
            try
            {
                // The final argument lets an existing target file be overwritten.
                File.Copy(sourcePath, targetPath, true);
            }
            catch (Exception ex)
            {
                log.Warn(ex, string.Format("Error Copying file {0} to {1}", sourcePath, targetPath));
                return false;
            }

      return true;
    }

        public static string GetCheckSum(string filePath)
        {
            using (MD5 md5 = MD5.Create())
            using (var stream = File.OpenRead(filePath))
            {
                // Returns the 16-byte MD5 digest as 32 lowercase hex characters, with the hyphens
                // from BitConverter removed.
                return BitConverter.ToString(md5.ComputeHash(stream))
                    .Replace("-", string.Empty).ToLower();
            }

        }



        public static string GetTempPath()
        {
            string tempPath = System.IO.Path.GetTempPath();
            Guid g = Guid.NewGuid();
            // The "N" format gives 32 hex digits without hyphens, so each call creates a fresh,
            // uniquely named directory.
            string out_path = System.IO.Path.Combine(tempPath, g.ToString("N"));
            System.IO.Directory.CreateDirectory(out_path);
            return out_path;
        }

        public static string GetTempFilePath(string ext)
        {
            string tempPath = System.IO.Path.GetTempPath();
            Guid g = Guid.NewGuid();
            // Only builds a name and creates nothing; the dot is always added, so an empty ext
            // leaves a trailing dot.
            return System.IO.Path.Combine(tempPath, g.ToString("N") + "." + ext);
        }


        public static bool TryDelete(string path)
        {
            try
            {
                // Deleting a file that does not exist does not throw, so that case also returns
                // true.
                File.Delete(path);
                return true;
            }
            catch (Exception e)
            {
                return false;
            }
        }



        /// <summary>
        /// The empty string means no path yet, and reading Path once fills _Path and keeps that
        /// value for later reads.
        /// </summary>
        public abstract class TempBase
        {
            protected string _Path;
            protected abstract string _GetAndCreatePath();

            protected TempBase()
            {
                _Path = "";
            }

            public string Path
            {
                get
                {
                    if (_Path == "")
                        _Path = _GetAndCreatePath();

                    return _Path;
                }
            }
        }

        public class TempDir : TempBase
        {
            public TempDir() : base()
            {
            }

            protected override string _GetAndCreatePath()
            {
                return GetTempPath();
            }
        }

        public class TempFile : TempBase
        {
            private string _Extension;

            /// <summary>
            /// A non-empty path is used as is, so reading Path never generates a name for it.
            /// </summary>
            public TempFile(string path = "", string ext = "")
            {
                _Extension = "";
                _Extension = ext;
                _Path = path;
            }

            public string Extension
            {
                get
                {
                    if (_Extension != "")
                        return "." + _Extension;
                    else
                        return "";
                }
            }

            public bool Exists() => File.Exists(Path);

            protected override string _GetAndCreatePath()
            {
                // With no path given, this creates a new temp directory and returns a GUID-named
                // file path inside it, with Extension added; no file is created there.
                if (_Path == "")
                    _Path = GetTempPath();
                return System.IO.Path.Combine(Path, Guid.NewGuid().ToString("N") + Extension);
            }
        }
    }
}
