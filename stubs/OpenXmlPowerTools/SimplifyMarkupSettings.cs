// Replaces OpenXmlPowerTools.SimplifyMarkupSettings (OpenXmlPowerTools is not served): the switches
// the program sets; MarkupSimplifier.cs does the work.
namespace OpenXmlPowerTools
{
    /// <summary>
    /// These switches are properties here; OpenXmlPowerTools declares them as public fields.
    /// </summary>
    public class SimplifyMarkupSettings
    {
        public bool AcceptRevisions { get; set; }
        public bool NormalizeXml { get; set; }
        public bool RemoveBookmarks { get; set; }
        public bool RemoveComments { get; set; }
        public bool RemoveContentControls { get; set; }
        public bool RemoveEndAndFootNotes { get; set; }
        public bool RemoveFieldCodes { get; set; }
        public bool RemoveGoBackBookmark { get; set; }
        public bool RemoveHyperlinks { get; set; }
        public bool RemoveLastRenderedPageBreak { get; set; }
        public bool RemoveMarkupForDocumentComparison { get; set; }
        public bool RemovePermissions { get; set; }
        public bool RemoveProof { get; set; }
        public bool RemoveRsidInfo { get; set; }
        public bool RemoveSmartTags { get; set; }
        public bool RemoveSoftHyphens { get; set; }
        public bool RemoveWebHidden { get; set; }
        public bool ReplaceTabsWithSpaces { get; set; }
    }
}
