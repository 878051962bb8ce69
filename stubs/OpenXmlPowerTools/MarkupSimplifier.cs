// Part of the OpenXmlPowerTools replacement (OpenXmlPowerTools is not served): the markup
// simplification behind WmlDocument.SimplifyMarkup, over System.Xml.Linq. After the switched-on
// removals, neighbouring runs with the same run properties are joined, so that text typed in one
// go in Word (e.g. a template tag that Word split for proofing or rsid marks) is one w:t again.
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace OpenXmlPowerTools
{
    internal static class MarkupSimplifier
    {
        internal static readonly XNamespace W = "http://schemas.openxmlformats.org/wordprocessingml/2006/main";
        private static readonly XNamespace XmlNs = XNamespace.Xml;

        /// <summary>
        /// Changes one part's root element in place; the library's public SimplifyMarkup takes the
        /// whole document instead, and WmlDocument.SimplifyMarkup here calls this once for the main
        /// part, each header and each footer.
        /// </summary>
        public static void Simplify(XElement root, SimplifyMarkupSettings s)
        {
            if (s.AcceptRevisions)
            {
                // A w:del inside a paragraph's run properties (a deleted paragraph mark) is only
                // dropped here, and its paragraph is not joined with the next one, as it is when
                // Word or the library accepts that revision.
                Remove(root, "del", "moveFrom", "rPrChange", "pPrChange", "sectPrChange", "tblPrChange",
                    "tblGridChange", "trPrChange", "tcPrChange", "numberingChange",
                    "moveFromRangeStart", "moveFromRangeEnd", "moveToRangeStart", "moveToRangeEnd");
                Unwrap(root, "ins", "moveTo");
            }
            if (s.RemoveComments)
            {
                Remove(root, "commentRangeStart", "commentRangeEnd");
                RemoveRunsWith(root, "commentReference");
            }
            if (s.RemoveBookmarks)
                Remove(root, "bookmarkStart", "bookmarkEnd");
            else if (s.RemoveGoBackBookmark)
            {
                foreach (var start in root.Descendants(W + "bookmarkStart")
                    .Where(b => (string)b.Attribute(W + "name") == "_GoBack").ToList())
                {
                    var id = (string)start.Attribute(W + "id");
                    root.Descendants(W + "bookmarkEnd").Where(e => (string)e.Attribute(W + "id") == id).Remove();
                    start.Remove();
                }
            }
            if (s.RemoveContentControls)
            {
                foreach (var sdt in root.Descendants(W + "sdt").Reverse().ToList())
                    sdt.ReplaceWith(sdt.Elements(W + "sdtContent").Elements());
            }
            if (s.RemoveEndAndFootNotes)
                RemoveRunsWith(root, "footnoteReference", "endnoteReference");
            if (s.RemoveFieldCodes)
            {
                Remove(root, "fldChar", "instrText");
                Unwrap(root, "fldSimple");
            }
            if (s.RemoveLastRenderedPageBreak)
                Remove(root, "lastRenderedPageBreak");
            if (s.RemovePermissions)
                Remove(root, "permStart", "permEnd");
            if (s.RemoveProof)
                Remove(root, "proofErr", "noProof");
            if (s.RemoveRsidInfo || s.RemoveMarkupForDocumentComparison)
            {
                foreach (var e in root.DescendantsAndSelf())
                    e.Attributes().Where(a => a.Name.Namespace == W && a.Name.LocalName.StartsWith("rsid")).Remove();
                Remove(root, "rsids");
            }
            if (s.RemoveSmartTags)
            {
                Remove(root, "smartTagPr");
                Unwrap(root, "smartTag", "customXml");
            }
            if (s.RemoveSoftHyphens)
                Remove(root, "softHyphen");
            if (s.RemoveHyperlinks)
                Unwrap(root, "hyperlink");
            if (s.RemoveWebHidden)
                Remove(root, "webHidden");
            if (s.ReplaceTabsWithSpaces)
            {
                foreach (var tab in root.Descendants(W + "tab").Where(t => t.Parent?.Name == W + "r").ToList())
                    tab.ReplaceWith(new XElement(W + "t", new XAttribute(XmlNs + "space", "preserve"), " "));
            }
            // Run properties left empty by the removals above say nothing.
            root.Descendants(W + "rPr").Where(r => !r.HasElements && !r.HasAttributes && r.Parent?.Name == W + "r").Remove();
            // Runs left without content by the removals above.
            root.Descendants(W + "r").Where(r => !r.Elements().Any(e => e.Name != W + "rPr")).Remove();
            JoinRuns(root);
        }

        private static void Remove(XElement root, params string[] names)
        {
            var set = new HashSet<XName>(names.Select(n => W + n));
            root.Descendants().Where(e => set.Contains(e.Name)).ToList().ForEach(e => { if (e.Parent != null) e.Remove(); });
        }

        private static void Unwrap(XElement root, params string[] names)
        {
            var set = new HashSet<XName>(names.Select(n => W + n));
            // Innermost first, so nested wrappers come apart one after another.
            foreach (var e in root.Descendants().Where(e => set.Contains(e.Name)).Reverse().ToList())
            {
                var keep = e.Elements().Where(c => !c.Name.LocalName.EndsWith("Pr")).ToList();
                e.ReplaceWith(keep);
            }
        }

        private static void RemoveRunsWith(XElement root, params string[] names)
        {
            var set = new HashSet<XName>(names.Select(n => W + n));
            root.Descendants(W + "r").Where(r => r.Elements().Any(e => set.Contains(e.Name))).ToList().ForEach(r => r.Remove());
        }

        private static bool IsTextRun(XElement e) =>
            e.Name == W + "r" && e.Elements().All(c => c.Name == W + "rPr" || c.Name == W + "t");

        private static string Props(XElement run) => run.Element(W + "rPr")?.ToString(SaveOptions.DisableFormatting) ?? "";

        private static void JoinRuns(XElement root)
        {
            foreach (var parent in root.DescendantsAndSelf().Where(e => e.Elements(W + "r").Skip(1).Any()).ToList())
            {
                XElement previous = null;
                foreach (var child in parent.Elements().ToList())
                {
                    if (previous != null && IsTextRun(child) && Props(child) == Props(previous))
                    {
                        var text = string.Concat(previous.Elements(W + "t").Select(t => t.Value))
                                 + string.Concat(child.Elements(W + "t").Select(t => t.Value));
                        previous.Elements(W + "t").Remove();
                        previous.Add(new XElement(W + "t", new XAttribute(XmlNs + "space", "preserve"), text));
                        child.Remove();
                        continue;
                    }
                    previous = IsTextRun(child) ? child : null;
                }
            }
        }
    }
}
