// Plain stand-in for Spire.Doc (Spire.Doc.Document, FileFormat; commercial, not served): the members
// DocXOperations calls. It loads nothing and converts nothing: SaveToFile reports that Spire.Doc is
// not available, which ConversionHelper.TryConvert turns into False (use the LibreOffice method).
using System;
using System.IO;

namespace Spire.Doc
{
    public enum FileFormat
    {
        Docx,
        PDF
    }

    public class Document : IDisposable
    {
        private string _source;

        public void LoadFromFile(string fileName)
        {
            if (!File.Exists(fileName)) throw new FileNotFoundException("Document not found", fileName);
            _source = fileName;
        }

        public void SaveToFile(string fileName, FileFormat fileFormat)
        {
            throw new NotSupportedException($"Spire.Doc is not available here; {_source} was not converted to {fileFormat}.");
        }

        public void Dispose()
        {
        }
    }
}
