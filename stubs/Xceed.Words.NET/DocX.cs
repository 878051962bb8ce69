// Replaces DocX (Xceed.Words.NET.DocX; the DocX package is not served): only the members the
// program calls, over DocumentFormat.OpenXml. A DocX holds its package in memory; Xml is the
// w:body element of the main part, which callers edit directly. Save/SaveAs write the package with
// the current body; InsertDocument appends another document's body (with its images, hyperlinks
// and missing styles); InsertSectionPageBreak ends the current section with a next-page break;
// ReplaceText replaces regex matches within each paragraph's text.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Xml.Linq;
using DocumentFormat.OpenXml.Packaging;

namespace Xceed.Words.NET
{
    public enum DocumentTypes
    {
        Document,
        Template
    }

    public class DocX : IDisposable
    {
        private static readonly XNamespace W = "http://schemas.openxmlformats.org/wordprocessingml/2006/main";
        private static readonly XNamespace R = "http://schemas.openxmlformats.org/officeDocument/2006/relationships";

        private readonly string _path;
        private MemoryStream _stream;
        private WordprocessingDocument _package;
        private XDocument _main;
        private XDocument _styles;

        private DocX(string path, MemoryStream stream)
        {
            _path = path;
            _stream = stream;
            _package = WordprocessingDocument.Open(_stream, true);
            _main = Read(_package.MainDocumentPart);
            var stylesPart = _package.MainDocumentPart.StyleDefinitionsPart;
            _styles = stylesPart == null ? null : Read(stylesPart);
        }

        /// <summary>The body (w:body) of the main document part.</summary>
        public XElement Xml => _main.Root.Element(W + "body");

        public static DocX Load(string filename)
        {
            var ms = new MemoryStream();
            var bytes = File.ReadAllBytes(filename);
            ms.Write(bytes, 0, bytes.Length);
            return new DocX(filename, ms);
        }

        /// <summary>
        /// Only a main part with an empty body is written, with no styles part, so _styles stays
        /// null until InsertDocument brings styles in; a document made by DocX.Create comes with
        /// its own default styles.
        /// </summary>
        public static DocX Create(string filename, DocumentTypes documentType = DocumentTypes.Document)
        {
            var ms = new MemoryStream();
            var type = documentType == DocumentTypes.Template
                ? DocumentFormat.OpenXml.WordprocessingDocumentType.Template
                : DocumentFormat.OpenXml.WordprocessingDocumentType.Document;
            using (var doc = WordprocessingDocument.Create(ms, type))
            {
                var main = doc.AddMainDocumentPart();
                using (var s = main.GetStream(FileMode.Create, FileAccess.Write))
                    new XDocument(new XElement(W + "document", new XAttribute(XNamespace.Xmlns + "w", W.NamespaceName),
                        new XAttribute(XNamespace.Xmlns + "r", R.NamespaceName), new XElement(W + "body"))).Save(s);
            }
            return new DocX(filename, ms);
        }

        /// <summary>Writes the document to the path it was loaded from or created for.</summary>
        public void Save() => SaveAs(_path);

        public void SaveAs(string filename)
        {
            Write(_package.MainDocumentPart, _main);
            if (_styles != null)
                Write(_package.MainDocumentPart.StyleDefinitionsPart, _styles);
            using (var copy = _package.Clone(filename)) { }
        }

        /// <summary>Adds the body of another document at the end (append) or at the start of this one.</summary>
        public void InsertDocument(DocX remoteDocument, bool append = true)
        {
            var content = remoteDocument.Xml.Elements().Where(e => e.Name != W + "sectPr")
                .Select(e => new XElement(e)).ToList();
            var idMap = new Dictionary<string, string>();
            var remoteMain = remoteDocument._package.MainDocumentPart;
            foreach (var attr in content.SelectMany(e => e.DescendantsAndSelf()).SelectMany(e => e.Attributes())
                         .Where(a => a.Name.Namespace == R).ToList())
            {
                if (!idMap.TryGetValue(attr.Value, out var newId))
                {
                    newId = CopyRelationship(remoteMain, attr.Value);
                    idMap[attr.Value] = newId;
                }
                if (newId != null) attr.Value = newId;
            }
            MergeStyles(remoteDocument);
            var body = Xml;
            if (append)
            {
                var sect = body.Elements(W + "sectPr").LastOrDefault();
                if (sect != null) sect.AddBeforeSelf(content); else body.Add(content);
            }
            else
            {
                body.AddFirst(content);
            }
        }

        /// <summary>Ends the current section with a paragraph whose section starts the next page.</summary>
        public void InsertSectionPageBreak(bool trackChanges = false)
        {
            // trackChanges is ignored here and the break is written directly; in DocX, true
            // records it as a tracked change.
            var body = Xml;
            var finalSect = body.Elements(W + "sectPr").LastOrDefault();
            var sect = finalSect != null ? new XElement(finalSect) : new XElement(W + "sectPr");
            sect.Elements(W + "type").Remove();
            sect.AddFirst(new XElement(W + "type", new XAttribute(W + "val", "nextPage")));
            var p = new XElement(W + "p", new XElement(W + "pPr", sect));
            if (finalSect != null) finalSect.AddBeforeSelf(p); else body.Add(p);
        }

        /// <summary>
        /// Replaces each match of searchValue in a paragraph's text by what the handler returns for
        /// the match's first group (the whole match where the pattern has no group). The new text
        /// takes the run where the match starts.
        /// </summary>
        public void ReplaceText(string searchValue, Func<string, string> regexMatchHandler, bool trackChanges = false,
            RegexOptions options = RegexOptions.None)
        {
            // trackChanges is ignored here, so each replacement overwrites the text in place; in
            // DocX, true records the old text as a tracked deletion and the new text as a tracked
            // insertion.
            var regex = new Regex(searchValue, options);
            foreach (var paragraph in _main.Descendants(W + "p").ToList())
            {
                var texts = paragraph.Descendants(W + "t").Where(t => t.Ancestors(W + "p").First() == paragraph).ToList();
                if (texts.Count == 0) continue;
                var whole = string.Concat(texts.Select(t => t.Value));
                foreach (Match m in regex.Matches(whole).Cast<Match>().Reverse())
                {
                    var arg = m.Groups.Count > 1 ? m.Groups[1].Value : m.Value;
                    ReplaceRange(texts, m.Index, m.Length, regexMatchHandler(arg));
                }
            }
        }

        private static void ReplaceRange(List<XElement> texts, int index, int length, string replacement)
        {
            int pos = 0;
            bool placed = false;
            foreach (var t in texts)
            {
                var value = t.Value;
                int start = pos, end = pos + value.Length;
                pos = end;
                bool overlaps = length > 0 ? start < index + length && end > index : !placed && index >= start && index <= end;
                if (!overlaps) continue;
                int from = Math.Max(index - start, 0);
                int to = Math.Min(index + length - start, value.Length);
                t.Value = value.Substring(0, from) + (placed ? "" : replacement) + value.Substring(to);
                t.SetAttributeValue(XNamespace.Xml + "space", "preserve");
                placed = true;
            }
        }

        private string CopyRelationship(MainDocumentPart remoteMain, string id)
        {
            var main = _package.MainDocumentPart;
            var hyperlink = remoteMain.HyperlinkRelationships.FirstOrDefault(h => h.Id == id);
            if (hyperlink != null)
                return main.AddHyperlinkRelationship(hyperlink.Uri, hyperlink.IsExternal).Id;
            var external = remoteMain.ExternalRelationships.FirstOrDefault(x => x.Id == id);
            if (external != null)
                return main.AddExternalRelationship(external.RelationshipType, external.Uri).Id;
            OpenXmlPart part;
            try { part = remoteMain.GetPartById(id); }
            catch (ArgumentOutOfRangeException) { return null; }
            var added = main.AddPart(part);
            return main.GetIdOfPart(added);
        }

        private void MergeStyles(DocX remote)
        {
            if (remote._styles == null) return;
            if (_styles == null)
            {
                _package.MainDocumentPart.AddNewPart<StyleDefinitionsPart>();
                _styles = new XDocument(new XElement(remote._styles.Root));
                return;
            }
            var known = new HashSet<string>(_styles.Root.Elements(W + "style").Select(s => (string)s.Attribute(W + "styleId")));
            foreach (var style in remote._styles.Root.Elements(W + "style"))
                if (known.Add((string)style.Attribute(W + "styleId")))
                    _styles.Root.Add(new XElement(style));
        }

        private static XDocument Read(OpenXmlPart part)
        {
            using (var s = part.GetStream(FileMode.Open, FileAccess.Read))
                return XDocument.Load(s);
        }

        private static void Write(OpenXmlPart part, XDocument xml)
        {
            using (var s = part.GetStream(FileMode.Create, FileAccess.Write))
                xml.Save(s, SaveOptions.DisableFormatting);
        }

        public void Dispose()
        {
            _package?.Dispose();
            _package = null;
            _stream?.Dispose();
            _stream = null;
        }
    }
}
