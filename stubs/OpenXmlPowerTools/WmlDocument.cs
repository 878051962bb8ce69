// Replaces OpenXmlPowerTools.WmlDocument and SimplifyMarkup (OpenXmlPowerTools is not served).
// Only what the program calls: open a .docx from a path, read its main part as XML, and simplify
// its markup (main part, headers and footers) according to SimplifyMarkupSettings. Written over
// DocumentFormat.OpenXml; the document is held as bytes, so a simplified copy never touches the file.
using System;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using DocumentFormat.OpenXml.Packaging;

namespace OpenXmlPowerTools
{
    public class WmlDocument
    {
        private readonly byte[] _bytes;

        public string FileName { get; }

        public WmlDocument(string fileName)
        {
            FileName = fileName;
            _bytes = File.ReadAllBytes(fileName);
        }

        private WmlDocument(string fileName, byte[] bytes)
        {
            FileName = fileName;
            _bytes = bytes;
        }

        /// <summary>The root element (w:document) of the main document part, read afresh on each call.</summary>
        public XElement MainDocumentPart
        {
            get
            {
                using (var ms = new MemoryStream(_bytes, false))
                using (var doc = WordprocessingDocument.Open(ms, false))
                {
                    return ReadPart(doc.MainDocumentPart).Root;
                }
            }
        }

        /// <summary>Returns a new document whose main part, headers and footers are simplified.</summary>
        public WmlDocument SimplifyMarkup(SimplifyMarkupSettings settings)
        {
            using (var ms = new MemoryStream())
            {
                ms.Write(_bytes, 0, _bytes.Length);
                using (var doc = WordprocessingDocument.Open(ms, true))
                {
                    var main = doc.MainDocumentPart;
                    var parts = new OpenXmlPart[] { main }
                        .Concat(main.HeaderParts).Concat(main.FooterParts);
                    foreach (var part in parts)
                    {
                        var xdoc = ReadPart(part);
                        MarkupSimplifier.Simplify(xdoc.Root, settings);
                        using (var s = part.GetStream(FileMode.Create, FileAccess.Write))
                            xdoc.Save(s, SaveOptions.DisableFormatting);
                    }
                }
                return new WmlDocument(FileName, ms.ToArray());
            }
        }

        internal static XDocument ReadPart(OpenXmlPart part)
        {
            using (var s = part.GetStream(FileMode.Open, FileAccess.Read))
                return XDocument.Load(s);
        }
    }
}
