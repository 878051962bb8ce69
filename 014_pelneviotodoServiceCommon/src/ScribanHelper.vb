' Renders Word documents with Scriban by treating the XML of a .docx body as template text.
' OpenXmlPowerTools first simplifies the document markup, and the main part's first node becomes
' the template string. The rendered XML is parsed back, its children replace the body of a DocX
' scaffold, and the scaffold is saved to a new path. RenderSingleWordDocument renders through an
' ITextScriptable subject with a template the caller extracted, while
' RenderSingleWordDocumentFromJsonAsync builds its data from JSON and runs the whole extract,
' render and save sequence itself.
Imports Xceed.Words.NET
Imports System.Xml.Linq
Imports Scriban
Imports Newtonsoft.Json
Imports Scriban.Runtime
Imports pelnevio.Common.Logging
Imports NLog
Imports System.Dynamic

Public Module ScribanHelper

    Private ReadOnly log As LogService = New LogService(LogManager.GetCurrentClassLogger())

    ''' <summary>
    ''' Nested ExpandoObjects become nested ScriptObjects, so JSON {"a":{"b":1}} lets a template
    ''' read a.b. Any other value, including a list, is added unchanged, so expandos inside arrays
    ''' stay ExpandoObject.
    ''' </summary>
    Private Function BuildScriptObject(expando As ExpandoObject) As ScriptObject
        Dim dicObject As IDictionary(Of String, Object) = expando
        Dim scriptObject As New Scriban.Runtime.ScriptObject()
        For Each kvp In dicObject
            If TypeOf kvp.Value Is ExpandoObject Then
                scriptObject.Add(kvp.Key, BuildScriptObject(CType(kvp.Value, ExpandoObject)))
            Else
                scriptObject.Add(kvp.Key, kvp.Value)
            End If
        Next

        Return scriptObject
    End Function
    ''' <summary>
    ''' When the subject is an ObservableScriptObject, a template that fails to parse comes back
    ''' unchanged and is written into the scaffold as it is.
    ''' </summary>
    Public Sub RenderSingleWordDocument(subject As ITextScriptable, template As String, scaffold As DocX, scriptingOptions As ScriptOptions, outPath As String)

        Dim newMainPart = subject.RenderTextScript(template, scriptingOptions)

        ' The caller supplies and owns the scaffold; this path saves it but does not dispose it.
        ResaveScaffold(scaffold, newMainPart, outPath)
    End Sub

    Public Sub ResaveScaffold(scaffold As DocX, newMainPart As String, outPath As String)
        ' The scaffold's body is emptied and then filled with the children of the rendered body
        ' (the template is the body element from ExtractCleanMainPart). XElement.Parse throws if the
        ' output is not well-formed or has more than one root.
        scaffold.Xml.RemoveNodes()
        scaffold.Xml.Add(XElement.Parse(newMainPart).Nodes)
        scaffold.SaveAs(outPath)
    End Sub

    Public Class WordHelpers

        Private Shared ReadOnly log As LogService = New LogService(LogManager.GetCurrentClassLogger())

        Public Shared Function ExtractCleanMainPart(path As String) As String
            Dim wmlDocument As OpenXmlPowerTools.WmlDocument

            Try

                wmlDocument = New OpenXmlPowerTools.WmlDocument(path)
                ' These settings accept tracked revisions and strip bookmarks, comments, content
                ' controls, proofing marks, rsid attributes, smart tags, soft hyphens and
                ' hyperlinks, while footnotes, endnotes, field codes and tabs are kept.
                Dim mySettings As New OpenXmlPowerTools.SimplifyMarkupSettings()
                mySettings.AcceptRevisions = True
                mySettings.RemoveBookmarks = True
                mySettings.RemoveComments = True
                mySettings.RemoveContentControls = True
                mySettings.RemoveEndAndFootNotes = False
                mySettings.RemoveFieldCodes = False
                mySettings.RemoveLastRenderedPageBreak = True
                mySettings.RemovePermissions = True
                mySettings.RemoveProof = True
                mySettings.RemoveRsidInfo = True
                mySettings.RemoveSmartTags = True
                mySettings.RemoveSoftHyphens = True
                mySettings.ReplaceTabsWithSpaces = False

                mySettings.RemoveGoBackBookmark = True
                mySettings.NormalizeXml = False


                mySettings.RemoveHyperlinks = True
                mySettings.RemoveMarkupForDocumentComparison = True
                mySettings.RemoveWebHidden = True

                ' SimplifyMarkup returns a new document, which is why the result is assigned back
                ' to wmlDocument.
                wmlDocument = wmlDocument.SimplifyMarkup(mySettings)
                Return wmlDocument.MainDocumentPart.FirstNode.ToString()

            Catch ex As Exception
                ' Any failure is logged and rethrown.
                log.Error(ex, "Reading Word Doc")
                Throw
            End Try


        End Function
    End Class

    Public Async Function RenderSingleWordDocumentFromJsonAsync(templatePath As String, json As String, outPath As String) As Task

        Try
            Dim wmlDocument As New OpenXmlPowerTools.WmlDocument(templatePath)
            Dim cleanSettings As New OpenXmlPowerTools.SimplifyMarkupSettings() With {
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
                .RemoveWebHidden = True}
            ' These settings match ExtractCleanMainPart's setting for setting, so both routes feed
            ' the same simplified markup to Scriban.
            Dim mainPart = wmlDocument.SimplifyMarkup(cleanSettings).MainDocumentPart.FirstNode.ToString()
            Dim parsedTemplate = Template.Parse(mainPart)
            ' JSON that deserializes to Nothing, such as "null", leaves BuildScriptObject nothing
            ' to loop over, and the resulting exception goes to the Catch below.
            Dim scribanObject = BuildScriptObject(JsonConvert.DeserializeObject(Of ExpandoObject)(json))

            Dim result = Await parsedTemplate.RenderAsync(scribanObject)

            ' The output is parsed before the scaffold is opened, so malformed XML fails before
            ' any file is written.
            Dim XResult = XElement.Parse(result)

            ' The scaffold is loaded from the same template file, so the saved document keeps the
            ' template's other parts and styles and only its body is replaced.
            Using scaffold = DocX.Load(templatePath)
                scaffold.Xml.RemoveNodes()
                scaffold.Xml.Add(XResult.Nodes)
                scaffold.SaveAs(outPath)
            End Using

        Catch ex As Exception
            ' Errors are logged and rethrown, so the task faults when outPath was not written.
            log.Error(ex, "Reading Word Doc")
            Throw
        End Try
    End Function

End Module
