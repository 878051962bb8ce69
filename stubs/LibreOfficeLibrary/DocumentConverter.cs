// Replaces LibreOfficeLibrary.DocumentConverter (the library is neither in the tree nor served):
// ConvertToPdf, the one member the program calls. It runs LibreOffice headless
// (`soffice --headless --convert-to pdf`, Debian package libreoffice-writer) with a profile of its
// own per call, so conversions never share LibreOffice's lock, and moves the PDF to the target.
// The soffice program is taken from the argument, else from the environment variable SOFFICE_PATH,
// else from PATH.
using System;
using System.Diagnostics;
using System.IO;

namespace LibreOfficeLibrary
{
    public class DocumentConverter
    {
        private const int TimeoutSeconds = 180;

        public void ConvertToPdf(string sourcePath, string targetPath, string sofficePath = null)
        {
            if (!File.Exists(sourcePath))
                throw new FileNotFoundException("Document to convert not found", sourcePath);
            var soffice = sofficePath ?? Environment.GetEnvironmentVariable("SOFFICE_PATH") ?? "soffice";
            var work = Path.Combine(Path.GetTempPath(), "lo-convert-" + Guid.NewGuid().ToString("N"));
            var outDir = Path.Combine(work, "out");
            Directory.CreateDirectory(outDir);
            try
            {
                var profile = new Uri(Path.Combine(work, "profile")).AbsoluteUri;
                var psi = new ProcessStartInfo(soffice,
                    $"--headless --norestore \"-env:UserInstallation={profile}\" --convert-to pdf --outdir \"{outDir}\" \"{Path.GetFullPath(sourcePath)}\"")
                {
                    UseShellExecute = false,
                    RedirectStandardOutput = true,
                    RedirectStandardError = true,
                    CreateNoWindow = true
                };
                string output;
                using (var p = Process.Start(psi))
                {
                    var stderr = p.StandardError.ReadToEndAsync();
                    output = p.StandardOutput.ReadToEnd();
                    if (!p.WaitForExit(TimeoutSeconds * 1000))
                    {
                        p.Kill();
                        throw new TimeoutException($"LibreOffice did not convert {sourcePath} within {TimeoutSeconds} s");
                    }
                    output += stderr.Result;
                    if (p.ExitCode != 0)
                        throw new InvalidOperationException($"LibreOffice exited with {p.ExitCode}: {output}");
                }
                var produced = Path.Combine(outDir, Path.GetFileNameWithoutExtension(sourcePath) + ".pdf");
                if (!File.Exists(produced))
                    throw new InvalidOperationException($"LibreOffice wrote no PDF for {sourcePath}: {output}");
                var target = Path.GetFullPath(targetPath);
                Directory.CreateDirectory(Path.GetDirectoryName(target));
                if (File.Exists(target)) File.Delete(target);
                File.Move(produced, target);
            }
            finally
            {
                try { Directory.Delete(work, true); } catch (IOException) { } catch (UnauthorizedAccessException) { }
            }
        }
    }
}
