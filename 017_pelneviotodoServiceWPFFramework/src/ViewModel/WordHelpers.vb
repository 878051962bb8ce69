' Opens a Word document from the given path, simplifies its markup and returns the XML text of the
' main part's first node. During simplification, revisions are accepted, and bookmarks, comments,
' content controls, proofing marks and revision IDs are stripped, while footnotes and field codes
' stay. Any exception yields an empty string.
Imports System.Xml.Linq
Imports pelnevio.todoService.Common
Imports OpenXmlPowerTools

Namespace ViewModel

	Public Class WordHelpers

		Public Shared Function ExtractCleanMainPart(path As String) As String

			Try
				Dim vc = New WmlDocument(path)
				Dim wd = vc.SimplifyMarkup(New SimplifyMarkupSettings With {
								 .AcceptRevisions = True,
								 .RemoveBookmarks = True,
								 .RemoveComments = True,
								 .RemoveContentControls = True,
								 .RemoveEndAndFootNotes = False,
								 .RemoveFieldCodes = False,
								 .RemoveLastRenderedPageBreak = True,
								 .RemovePermissions = True,
								 .RemoveProof = True,
								 .RemoveRsidInfo = True,
								 .RemoveSmartTags = True,
								 .RemoveSoftHyphens = True,
								 .ReplaceTabsWithSpaces = False,
								 .RemoveGoBackBookmark = True,
								 .NormalizeXml = False,
								 .RemoveHyperlinks = True,
								 .RemoveMarkupForDocumentComparison = True,
								 .RemoveWebHidden = True
								 })
				Return CType(wd.MainDocumentPart, XContainer).FirstNode.ToString
			Catch
			End Try

			Return ""
		End Function

	End Class

End Namespace
