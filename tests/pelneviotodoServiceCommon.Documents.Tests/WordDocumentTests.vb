Imports System.Xml.Linq
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports pelnevio.todoService.Common
Imports Xceed.Words.NET

''' <summary>
''' A Word template rendered per record through ScribanHelper (as 017's document generator does),
''' merged through DocXOperations and converted to PDF with LibreOffice.
''' </summary>
Public Class WordDocumentTests
    Implements IDisposable

    ''' <summary>
    ''' The WordprocessingML namespace that the template's w: prefix is bound to.
    ''' </summary>
    Private Const WNs As String = "http://schemas.openxmlformats.org/wordprocessingml/2006/main"
    ''' <summary>
    ''' A directory unique to each test instance. Dispose deletes it together with every rendered
    ''' file.
    ''' </summary>
    Private ReadOnly _Dir As String = Path.Combine(Path.GetTempPath(), "docs-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(_Dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_Dir, True)
    End Sub

    ''' <summary>
    ''' A template as Word saves it: the tag of the second paragraph is split over runs by rsid and
    ''' proofing marks.
    ''' </summary>
    Private Function WriteTemplate() As String
        ' Builds a minimal .docx by hand: only a main document part, with no styles or settings
        ' parts.
        Dim file = Path.Combine(_Dir, "template.docx")
        ' The first paragraph has no tag. In the second, "{{", "name" and " }}" sit in three runs
        ' with proofErr elements between them, while "{{ alter }}" lies whole inside one run.
        Dim xml = "<w:document xmlns:w=""" & WNs & """><w:body>" &
            "<w:p w:rsidR=""00A1""><w:r><w:t>Brief</w:t></w:r></w:p>" &
            "<w:p><w:r w:rsidR=""00B2""><w:t xml:space=""preserve"">Hallo {{</w:t></w:r><w:proofErr w:type=""spellStart""/>" &
            "<w:r w:rsidR=""00C3""><w:t>name</w:t></w:r><w:proofErr w:type=""spellEnd""/><w:r><w:t xml:space=""preserve""> }}, du bist {{ alter }}.</w:t></w:r></w:p>" &
            "<w:sectPr><w:pgSz w:w=""11906"" w:h=""16838""/></w:sectPr></w:body></w:document>"
        Using doc = WordprocessingDocument.Create(file, DocumentFormat.OpenXml.WordprocessingDocumentType.Document)
            Dim main = doc.AddMainDocumentPart()
            Using s = main.GetStream(FileMode.Create)
                XDocument.Parse(xml).Save(s)
            End Using
        End Using
        Return file
    End Function

    ''' <summary>
    ''' An InstantScriptable indexed by the same names the template's tags use.
    ''' </summary>
    Private Shared Function Record(name As String, alter As Integer) As TextTemplate.InstantScriptable
        Dim r As New TextTemplate.InstantScriptable()
        r("name") = name
        r("alter") = alter
        Return r
    End Function

    ''' <summary>
    ''' InnerText joins the texts of all runs in a paragraph, so split runs compare as one string.
    ''' The file is opened read-only.
    ''' </summary>
    Private Shared Function Paragraphs(file As String) As List(Of String)
        Using doc = WordprocessingDocument.Open(file, False)
            Return doc.MainDocumentPart.Document.Body.Elements(Of Paragraph)().Select(Function(p) p.InnerText).ToList()
        End Using
    End Function

    Private Function RenderTwo() As String()
        Dim template = WriteTemplate()
        ' The main part is extracted once and the scaffold is loaded once, and both are reused for
        ' both records. The second file is expected to contain nothing from the first.
        Dim mainPart = ScribanHelper.WordHelpers.ExtractCleanMainPart(template)
        Dim outFiles = {Path.Combine(_Dir, "anna.docx"), Path.Combine(_Dir, "ben.docx")}
        Using scaffold = DocX.Load(template)
            ' Nothing is passed for the script options.
            ScribanHelper.RenderSingleWordDocument(Record("Anna", 7), mainPart, scaffold, Nothing, outFiles(0))
            ScribanHelper.RenderSingleWordDocument(Record("Ben", 9), mainPart, scaffold, Nothing, outFiles(1))
        End Using
        Return outFiles
    End Function

    <Fact>
    Public Sub TemplateRendersOneDocumentPerRecord()
        Dim files = RenderTwo()

        ' "Hallo Anna" shows that the tag split over runs is expected to render like a whole one.
        Assert.Equal({"Brief", "Hallo Anna, du bist 7."}, Paragraphs(files(0)))
        Assert.Equal({"Brief", "Hallo Ben, du bist 9."}, Paragraphs(files(1)))
    End Sub

    ''' <summary>A record's fields as the DynamicObject that ObservableScriptObject wraps.</summary>
    Private Class Fields
        Inherits System.Dynamic.DynamicObject
        ''' <summary>
        ''' Field names mapped to values, filled by the test.
        ''' </summary>
        Public ReadOnly Values As New Dictionary(Of String, Object)
        ''' <summary>
        ''' An unknown name returns False, so the dynamic lookup fails instead of yielding Nothing.
        ''' </summary>
        Public Overrides Function TryGetMember(binder As System.Dynamic.GetMemberBinder, ByRef result As Object) As Boolean
            Return Values.TryGetValue(binder.Name, result)
        End Function
    End Class

    <Fact>
    Public Sub ValuesWithXmlCharactersRenderWithTheGeneratorsOptions()
        Dim template = WriteTemplate()
        Dim outFile = Path.Combine(_Dir, "mueller.docx")
        Dim record As New Fields
        record.Values("name") = "Müller & Söhne <GmbH>"
        record.Values("alter") = 3

        Using scaffold = DocX.Load(template)
            ' With EscapeForXML set, "&" and "<" are escaped in the document XML. The paragraph
            ' text read back, with entities decoded, must then equal the raw value.
            ScribanHelper.RenderSingleWordDocument(New ObservableScriptObject(record), ScribanHelper.WordHelpers.ExtractCleanMainPart(template), scaffold, New ScriptOptions With {.EscapeForXML = True}, outFile)
        End Using

        Assert.Equal({"Brief", "Hallo Müller & Söhne <GmbH>, du bist 3."}, Paragraphs(outFile))
    End Sub

    <Fact>
    Public Sub MergedDocumentHoldsBothInOrderWithSectionBreaks()
        Dim files = RenderTwo()
        Dim merged = Path.Combine(_Dir, "merged.docx")

        ' With the third argument True, the test expects the output to hold one SectionProperties
        ' per input.
        DocXOperations.MergeFiles(merged, files, True)

        ' Empty paragraphs are dropped before comparing, so only the order of the text paragraphs
        ' is checked.
        Dim texts = Paragraphs(merged).Where(Function(t) t <> "").ToList()
        Assert.Equal({"Brief", "Hallo Anna, du bist 7.", "Brief", "Hallo Ben, du bist 9."}, texts)
        Using doc = WordprocessingDocument.Open(merged, False)
            Assert.Equal(2, doc.MainDocumentPart.Document.Body.Descendants(Of SectionProperties)().Count())
        End Using

        ' A missing input fails the merge instead of passing as written.
        Assert.ThrowsAny(Of Exception)(Sub() DocXOperations.MergeFiles(Path.Combine(_Dir, "lost.docx"), {files(0), Path.Combine(_Dir, "missing.docx")}, True))
    End Sub

    ''' <summary>
    ''' LibreOfficeFact marks the test as skipped when soffice is not found on PATH.
    ''' </summary>
    <LibreOfficeFact>
    Public Sub LibreOfficeConvertsRenderedDocumentToPdf()
        Dim files = RenderTwo()

        ' The helper is disposed right after Convert. The PDF is expected next to the .docx, under
        ' the same name with a .pdf extension.
        Using converter As New DocXOperations.ConversionHelper(DocXOperations.PDFConversionMethods.LibreOffice)
            converter.Convert(files(0))
        End Using

        Dim pdf = Path.ChangeExtension(files(0), ".pdf")
        Assert.True(IO.File.Exists(pdf))
        ' Only the first four bytes are checked: every PDF file starts with "%PDF".
        Assert.Equal("%PDF", System.Text.Encoding.ASCII.GetString(IO.File.ReadAllBytes(pdf), 0, 4))
    End Sub

    <Fact>
    Public Sub TemplateAssignsVariablesAndLoops()
        ' The template assigns only gruss. The expected output shows that Test itself supplies
        ' name and kinder.
        Dim result = TextTemplate.Test("{{ gruss = 'Hallo' }}{{ gruss }} {{ name }}:{{ for k in kinder }} {{ k.name }}{{ end }}")

        Assert.Equal("Hallo Erika Beispiel: Anna Ben Carla", result)
    End Sub

End Class

''' <summary>Runs only where LibreOffice (soffice) is installed.</summary>
Public Class LibreOfficeFactAttribute
    Inherits FactAttribute

    Public Sub New()
        ' A missing PATH gives an empty string, which splits into a single empty entry that the
        ' check below skips.
        Dim paths = If(Environment.GetEnvironmentVariable("PATH"), "").Split(Path.PathSeparator)
        ' The file name is checked exactly as "soffice", with no extension added. When no PATH
        ' directory holds it, Skip is set and xUnit reports the test as skipped.
        If Not paths.Any(Function(p) p <> "" AndAlso IO.File.Exists(Path.Combine(p, "soffice"))) Then
            Skip = "LibreOffice (soffice) is not installed"
        End If
    End Sub
End Class
