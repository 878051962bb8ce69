// Plain stand-in for Microsoft.Office.Interop.Word (COM interop with an installed Microsoft Word;
// not served, and no Word here): Application, _Application, Documents, Document and WdExportFormat,
// the members DocXOperations calls. Starting Word fails as it does where Word is not installed
// (COM class not registered), so ConversionHelper.TryConvert answers False for this method.
using System;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Word
{
    public enum WdExportFormat
    {
        wdExportFormatPDF = 17,
        wdExportFormatXPS = 18
    }

    public interface _Application
    {
        Documents Documents { get; }
        void Quit(object SaveChanges = null);
    }

    public class Application : _Application
    {
        private const int REGDB_E_CLASSNOTREG = unchecked((int)0x80040154);

        public Application()
        {
            throw new COMException("Microsoft Word is not installed (class not registered).", REGDB_E_CLASSNOTREG);
        }

        public Documents Documents => throw new InvalidOperationException("Microsoft Word is not running.");

        public void Quit(object SaveChanges = null)
        {
        }
    }

    public interface Documents
    {
        Document Open(object FileName);
    }

    public interface Document
    {
        void Activate();
        void ExportAsFixedFormat(string OutputFileName, WdExportFormat ExportFormat);
    }
}
