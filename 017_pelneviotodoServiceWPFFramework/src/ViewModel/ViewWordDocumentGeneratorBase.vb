' Generates Word documents, and optionally PDFs, from a .docx template whose main text is a
' Scriban script, for the subjects held by the base generator. A template comes either from a
' cloud attachment, which is fetched and then handled as a local file, or from a chosen local
' file. Setting LocalTemplatePath extracts the main part and parses it, and that parse enables the
' render command. RenderNowExecute first asks where output should go, then GenerateNow renders one
' document per subject or one for all, converts to PDF when asked and hands files to the
' AttachFile hook, and ReportResult offers follow-ups such as merging or opening the results.
Imports ClosedXML.Excel
Imports GalaSoft.MvvmLight.CommandWpf
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.Logging
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Common.DocXOperations
Imports pelnevio.todoService.Common.ScribanHelper
Imports pelnevio.todoService.Common.ScribanHelper.FuncCollection
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.todoService.Common.ViewModel.ServiceAttachments
Imports pelnevio.todoService.WPFFramework.ViewModel.AttachmentViewModels
Imports Scriban
Imports Scriban.Parsing
Imports Scriban.Runtime
Imports System.ComponentModel
Imports System.IO
Imports System.Linq.Expressions
Imports System.Runtime.CompilerServices
Imports System.Windows.Input
Imports Xceed.Words.NET

Namespace ViewModel
    ''' <summary>
    ''' Specialises the Scriban generator for Word output; T must be scriptable so that each subject
    ''' can render both the template text and its own file name.
    ''' </summary>
    Public MustInherit Class ViewWordDocumentGeneratorBase(Of T As ITextScriptable)
        Inherits ViewScribanGeneratorBase(Of T)

        Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger)

        Protected Overrides Function _GetDisplayName() As Task(Of String)
            Return Task.FromResult("Dokumentengenerator")
        End Function

        ''' <summary>
        ''' Reads the shared template attachment list from the service locator on every access;
        ''' nothing is cached here.
        ''' </summary>
        Public ReadOnly Property AttachmentList As ViewDocumentAttachments
            Get
                Return WPFServiceLocator.TemplateAttachments
            End Get
        End Property

        Private _LocalTemplatePath As String
        Public Property LocalTemplatePath As String
            Get
                Return _LocalTemplatePath
            End Get
            Set(value As String)
                ' Set returns True only when the value actually changed, so assigning the same
                ' path again does not run TryPrepareTemplate a second time.
                If [Set](Of String)(Function() LocalTemplatePath, _LocalTemplatePath, value) Then
                    TryPrepareTemplate()
                End If
            End Set
        End Property


        Private _SelectedAttachment As ViewTemplate
        Public Property SelectedAttachment As ViewTemplate
            Get
                Return _SelectedAttachment
            End Get
            Set(value As ViewTemplate)
                ' A cleared selection (Nothing) is stored but loads nothing, so the previous
                ' template path and settings stay in place.
                If [Set](Function() Me.SelectedAttachment, _SelectedAttachment, value) AndAlso value IsNot Nothing Then
                    LoadTemplate()
                End If

            End Set
        End Property

        Public Enum TemplateSources
            <Description("Cloud-Vorlage")>
            TemplateAttachment

            <Description("Lokale Datei")>
            LocalFile
        End Enum
        Private _TemplateSource As TemplateSources = TemplateSources.TemplateAttachment
        Public Property TemplateSource As TemplateSources
            Get
                Return _TemplateSource
            End Get
            Set(value As TemplateSources)
                ' Switching the source empties LocalTemplatePath; if it held a path, its setter
                ' then prepares again with an empty path, which drops the parsed template and sets
                ' TemplateReady to False.
                If [Set](Function() TemplateSource, _TemplateSource, value) Then
                    LocalTemplatePath = ""
                End If
            End Set
        End Property

        Public Property PDFConverter As DocXOperations.PDFConversionMethods = DocXOperations.PDFConversionMethods.LibreOffice
        Public Property TargetFilename As String = ""

        ''' <summary>
        ''' Chooses between one document per subject, one document for all subjects, or per-subject
        ''' documents merged afterwards; LoadTemplate overwrites it with the template's default.
        ''' </summary>
        Private _OutputMode As TemplateMetaData.RenderMethods = TemplateMetaData.RenderMethods.OneFilePerSubject
        Public Property OutputMode As TemplateMetaData.RenderMethods
            Get
                Return _OutputMode
            End Get
            Set(value As TemplateMetaData.RenderMethods)
                log.Debug($"Setting OutputMode to {value}")
                [Set](Function() OutputMode, _OutputMode, value)
            End Set
        End Property

        ''' <summary>
        ''' Used as a flag set: SaveToDisk and AttachToOrigin are tested independently with HasFlag,
        ''' so both can apply in one run.
        ''' </summary>
        Private _AfterRendering As TemplateMetaData.AfterRenderingActions = TemplateMetaData.AfterRenderingActions.SaveToDisk

        Public Property AfterRendering As TemplateMetaData.AfterRenderingActions
            Get
                Return _AfterRendering
            End Get
            Set(value As TemplateMetaData.AfterRenderingActions)
                [Set](Function() AfterRendering, _AfterRendering, value)
            End Set
        End Property

        ''' <summary>
        ''' Values are bit flags, so Both (3) equals DocX (1) Or PDF (2); HasFlag(PDF) is true for
        ''' PDF and Both, and HasFlag(DocX) is true for DocX and Both.
        ''' </summary>
        <Flags>
        Public Enum OutputFormats
            <Description("Microsoft Word Open XML Format (docx)")>
            DocX = 1

            <Description("Portable Document Format (pdf)")>
            PDF = 2

            <Description("Beides (docx+pdf)")>
            Both = 3
        End Enum

        Public Property OutputFormat As OutputFormats = OutputFormats.DocX

        ''' <summary>
        ''' Folder for per-subject files; RenderNowExecute fills it before generating, using the
        ''' temp folder when files are only attached or merged later.
        ''' </summary>
        Public Property OutputDirectory As String

        ''' <summary>
        ''' Target path for single-file and merged output; after a successful PDF conversion in
        ''' single-file mode it is replaced by the PDF path.
        ''' </summary>
        Public Property OutputFilename As String

        ''' <summary>
        ''' Text extracted from the template's main part; it is the source for both parsing and
        ''' rendering.
        ''' </summary>
        Private MainPartText As String
        ''' <summary>
        ''' Parsed form used to check the template and enable the render command; rendering parses
        ''' the text again and does not reuse this object.
        ''' </summary>
        Private ScribanTemplate As Template

        ''' <summary>
        ''' Recomputed on every call by passing the extracted text through ExtendByScript, so the
        ''' result reflects whatever ExtendByScript uses at the moment of the call.
        ''' </summary>
        Private Function MainPart() As String
            Return ExtendByScript(MainPartText)
        End Function

        ''' <summary>
        ''' Builds the render command with RenderNowCanExecute as its guard; the command calls
        ''' RenderNowExecute with unattended left False, so results are reported through dialogs.
        ''' </summary>
        Public Sub New(ByVal sourceItems As IEnumerable(Of T))
            MyBase.New(sourceItems)


            _RenderNowCommand = New RelayCommand(
                execute:=Sub()
                             RenderNowExecute()
                         End Sub,
                canExecute:=AddressOf RenderNowCanExecute
            )
        End Sub

        ''' <summary>
        ''' Runs after the template path changes: an empty path clears both the text and the parsed
        ''' template, otherwise the main part is extracted from the .docx and parsed as extended
        ''' script.
        ''' </summary>
        Protected Overrides Sub _PrepareTemplate()
            If LocalTemplatePath <> "" Then

                MainPartText = WordHelpers.ExtractCleanMainPart(LocalTemplatePath)
                ScribanTemplate = Template.Parse(MainPart())
            Else
                ScribanTemplate = Nothing
                MainPartText = ""
            End If

            ' Ready only for a template that parsed without errors; no template at all also counts
            ' as not ready.
            TemplateReady = ScribanTemplate IsNot Nothing AndAlso Not ScribanTemplate.HasErrors

            ' Messages are replaced only when there are errors, so a successful parse keeps
            ' whatever list was stored before; each message is wrapped together with the extracted
            ' text.
            If ScribanTemplate IsNot Nothing AndAlso ScribanTemplate.HasErrors Then
                ParserMessages = ScribanTemplate.Messages.ToList.Select(
                    Function(M)
                        Return New ScribanLogMessage(MainPartText, M)
                    End Function).ToList
            End If
            ' Raised under the method's name so listeners learn that a preparation pass has
            ' finished, whatever its outcome.
            RaisePropertyChanged("_PrepareTemplate")
        End Sub

        Private _ParserMessages As List(Of ScribanLogMessage)
        Public Property ParserMessages As List(Of ScribanLogMessage)
            Get
                Return _ParserMessages
            End Get
            Set(value As List(Of ScribanLogMessage))
                [Set](Function() Me.ParserMessages, _ParserMessages, value)
            End Set
        End Property

        ''' <summary>
        ''' Renders all subjects into one document. The template is parsed anew, the subjects are
        ''' exposed to the script as an array under _s, and option variables are added afterwards,
        ''' so they overwrite any key with the same name, including _s. Any failure in parsing,
        ''' rendering or saving is logged with the target path and returned as False instead of
        ''' being thrown.
        ''' </summary>
        Private Shared Function TryRenderSingleWordDocument(
            ByVal subjects As IEnumerable(Of ITextScriptable),
            ByVal templateText As String,
            ByVal scaffold As DocX,
            ByVal scriptingOptions As ScriptOptions,
            ByVal outPath As String) As Boolean
            Try
                Dim context As New TemplateContext
                Dim m As Template = Template.Parse(templateText)
                Dim so As New ScriptObject

                'Daten (an den Service übergebene Variablen)
                so("_s") = subjects.ToArray

                'Scribanvariablen
                If scriptingOptions IsNot Nothing Then
                    ' Context settings come from the options; with Nothing options this block is
                    ' skipped and the script sees only _s.
                    scriptingOptions.Apply(context)

                    'andere übergebene Variablen
                    For Each V In scriptingOptions.AdditionalVariables
                        so(V.Key) = V.Value
                    Next
                End If

                'Alles anwenden und rendern
                Dim out As String = ScriptOptions.PushAndRender(so, context, m)

                'Rendering INTO document
                ScribanHelper.ResaveScaffold(scaffold, out, outPath)
            Catch ex As Exception
                log.Warn(ex, "Error rendering single DocX to {0}", Function() New Object() {outPath})
                Return False
            End Try

            Return True
        End Function

        ''' <summary>
        ''' Single-subject variant: wraps RenderSingleWordDocument so that a failing subject is
        ''' logged and yields False, which lets the caller continue with the next subject.
        ''' </summary>
        Private Shared Function TryRenderSingleWordDocument(
            ByVal subject As ITextScriptable,
            ByVal templateText As String,
            ByVal scaffold As DocX,
            ByVal scriptingOptions As ScriptOptions,
            ByVal outPath As String) As Boolean
            Try
                RenderSingleWordDocument(subject, templateText, scaffold, scriptingOptions, outPath)
            Catch ex As Exception
                log.Warn(ex, "Error rendering single DocX to {0}", Function() New Object() {outPath})
                Return False
            End Try

            Return True
        End Function

        ''' <summary>
        ''' The subject renders the template itself via RenderTextScript, so the variables the
        ''' script can use come from that implementation; the result is written through
        ''' ResaveScaffold to outPath. Exceptions propagate to the caller.
        ''' </summary>
        Private Shared Sub RenderSingleWordDocument(
            ByVal subject As ITextScriptable,
            ByVal templateText As String,
            ByVal scaffold As DocX,
            ByVal scriptingOptions As ScriptOptions,
            ByVal outPath As String)

            Dim output As String = subject.RenderTextScript(templateText, scriptingOptions)

            ScribanHelper.ResaveScaffold(scaffold, output, outPath)
        End Sub

        ''' <summary>
        ''' Hook for derived classes to attach a generated file to its subject; the default
        ''' completes at once. GenerateNow awaits it once per generated file when AfterRendering
        ''' includes AttachToOrigin.
        ''' </summary>
        Public Overridable Function AttachFile(ByVal subject As T, ByVal filepath As String) As Task
            Return Task.CompletedTask
        End Function

        ''' <summary>
        ''' Builds an output file name by rendering TargetFilename as a script. With a subject, that
        ''' subject renders it; with Nothing, a temporary scriptable exposes all subjects under _s.
        ''' The text is passed through GetSafeFilename, trimmed and given the extension, e.g. a
        ''' render of 'Vertrag 7 ' left unchanged by GetSafeFilename, with extension docx, gives
        ''' 'Vertrag 7.docx'.
        ''' </summary>
        Private Function GetRenderedFileName(ByVal subject As T, ByVal extension As String) As String
            Dim outFilename As String
            If subject Is Nothing Then
                Dim ti As TextTemplate.InstantScriptable = New TextTemplate.InstantScriptable
                ti("_s") = Subjects.ToArray
                outFilename = FileHelper.GetSafeFilename(ti.RenderTextScript(ExtendByScript(TargetFilename), GetOptions(False))).Trim & "." & extension
            Else
                outFilename = FileHelper.GetSafeFilename(subject.RenderTextScript(ExtendByScript(TargetFilename), GetOptions(False))).Trim & "." & extension
            End If
            Return outFilename

        End Function

        ''' <summary>
        ''' Reading Result waits for the task if it has not finished yet.
        ''' </summary>
        Private Sub FileAttached(ByVal obj As Task(Of Boolean))
            log.Debug(obj.Result.ToString)
        End Sub

#Region "Commands"

#Region "SelectLocalTemplateCommand"

        ''' <summary>
        ''' Assigning the dialog result to LocalTemplatePath runs template preparation through that
        ''' property's setter.
        ''' </summary>
        Public ReadOnly Property SelectLocalTemplateCommand As ICommand = New RelayCommand(execute:=AddressOf SelectLocalTemplateExecute)

        Private Sub SelectLocalTemplateExecute()
            LocalTemplatePath = FileEncryption.ChooseFile("Word Dokument (*.docx)|*.docx")
        End Sub
#End Region

#Region "RenderNowCommand"
        ''' <summary>
        ''' Assigned once in the constructor; whether it can execute depends on ScribanTemplate.
        ''' </summary>
        Public ReadOnly Property RenderNowCommand As ICommand

        ''' <summary>
        ''' Enabled as soon as a template object exists, whether or not it has parser errors; before
        ''' any template is loaded, or after the path is cleared, the command is disabled.
        ''' </summary>
        Private Function RenderNowCanExecute() As Boolean
            Return ScribanTemplate IsNot Nothing
        End Function

        ''' <summary>
        ''' Collects the outcome of one GenerateNow run: counts and paths of the produced files per
        ''' format, and the last exception caught, which a later per-subject failure overwrites.
        ''' </summary>
        Public Class GenerationResultWrapper
            Public Property DocXFileCount As Integer
            Public Property PDFFileCount As Integer
            Public Property CaughtException As Exception
            Public Property Success As Boolean

            Public Property GeneratedDocXFiles As New List(Of String)
            Public Property GeneratedPDFFiles As New List(Of String)
        End Class


        ''' <summary>
        ''' Copies the template's stored defaults into the generator settings first, then fetches
        ''' the attachment and uses the result as LocalTemplatePath, which triggers parsing. As an
        ''' Async Sub it hands control back to the SelectedAttachment setter at the first Await, so
        ''' the template becomes ready only after the fetch completes.
        ''' </summary>
        Private Async Sub LoadTemplate()
            With SelectedAttachment.TemplateInfo
                InitScript = .ScribanInit
                OutputMode = .DefaultRenderMethod
                AfterRendering = .DefaultProcessing
                TargetFilename = .DefaultFilename
                IsAdjustable = .AllowPresetChanges
            End With

            'Wenn ein Template angehängt ist, öffnen wir das sofort als lokales Template
            LocalTemplatePath = Await SelectedAttachment.Target.Fetch
        End Sub
#End Region

#End Region

        ''' <summary>
        ''' Produces all documents for the current settings; OutputDirectory or OutputFilename must
        ''' be set beforehand, as RenderNowExecute does. The scaffold is loaded once from
        ''' LocalTemplatePath and reused for every subject, and the converter is created once and
        ''' disposed at the end.
        ''' </summary>
        Public Async Function GenerateNow() As Task(Of GenerationResultWrapper)
            Dim info As New GenerationResultWrapper

            Try
                ' MainOptions from GetOptions(True) are used for the document body; file names are
                ' rendered with GetOptions(False) inside GetRenderedFileName.
                Dim MainOptions As ScriptOptions = GetOptions(True)
                Dim RestOptions As ScriptOptions = GetOptions(False)

                Using ScaffoldDoc As DocX = DocX.Load(LocalTemplatePath)

                    Dim Converter As DocXOperations.PDFConversionMethods
                    ' Both PDF and Both request LibreOffice conversion; DocX alone creates the
                    ' helper with no conversion.
                    If OutputFormat.HasFlag(OutputFormats.PDF) Then
                        Converter = DocXOperations.PDFConversionMethods.LibreOffice
                    Else
                        Converter = DocXOperations.PDFConversionMethods.None
                    End If

                    Using PDFer As New DocXOperations.ConversionHelper(Converter)

                        ' MergeFiles renders exactly like OneFilePerSubject here; the merge into
                        ' one file happens later, in ReportResult.
                        If OutputMode = TemplateMetaData.RenderMethods.OneFilePerSubject OrElse OutputMode = TemplateMetaData.RenderMethods.MergeFiles Then

                            For Each O As T In Subjects()
                                ' Each subject has its own Try, so a failure is logged and
                                ' recorded while the loop continues with the next subject.
                                Try
                                    Dim TargetFilename As String = GetRenderedFileName(O, "docx")

                                    If BusyObject IsNot Nothing Then
                                        BusyObject.BusyContent = $"Erzeuge {TargetFilename}"
                                    End If
                                    Dim DoxPath As String = Path.Combine(OutputDirectory, TargetFilename)

                                    Dim LastFilePath As String = DoxPath
                                    Dim PDFPath As String = Path.ChangeExtension(DoxPath, "pdf")

                                    ' When only PDF is wanted (OutputFormat = 2), the .docx is
                                    ' rendered into the temp folder under the same name while the
                                    ' PDF still goes to OutputDirectory, e.g. A.docx in temp is
                                    ' converted to A.pdf in OutputDirectory.
                                    If Not OutputFormat.HasFlag(OutputFormats.DocX) Then
                                        LastFilePath = Path.Combine(FileHelper.GetTempPath, TargetFilename)
                                    End If

                                    If TryRenderSingleWordDocument(O, MainPart, ScaffoldDoc, MainOptions, LastFilePath) Then
                                        ' Conversion is tried only after a successful render; a
                                        ' failed conversion is not counted, and the .docx branch
                                        ' below still runs.
                                        If OutputFormat.HasFlag(OutputFormats.PDF) AndAlso PDFer.TryConvert(LastFilePath, PDFPath) Then
                                            If BusyObject IsNot Nothing Then
                                                BusyObject.BusyContent = $"Erzeuge PDF Datei aus {TargetFilename}"
                                            End If
                                            info.GeneratedPDFFiles.Add(PDFPath)
                                            info.PDFFileCount += 1

                                            ' The PDF is attached before the .docx, so with Both
                                            ' each subject gets two AttachFile calls.
                                            If AfterRendering.HasFlag(TemplateMetaData.AfterRenderingActions.AttachToOrigin) Then
                                                Await AttachFile(O, PDFPath)
                                            End If
                                        End If
                                        If OutputFormat.HasFlag(OutputFormats.DocX) Then
                                            info.GeneratedDocXFiles.Add(LastFilePath)
                                            info.DocXFileCount += 1

                                            If AfterRendering.HasFlag(TemplateMetaData.AfterRenderingActions.AttachToOrigin) Then
                                                Await AttachFile(O, LastFilePath)
                                            End If
                                        End If
                                    End If
                                Catch ex As Exception
                                    log.Warn(ex, "Error while rendering one of many documents")
                                    info.CaughtException = ex
                                End Try
                            Next
                        ElseIf OutputMode = TemplateMetaData.RenderMethods.SubjectsInSingleFile Then
                            ' Single-file mode: the .docx always goes to OutputFilename and the
                            ' PDF lands beside it with the extension changed, e.g. Liste.docx and
                            ' Liste.pdf in the same folder.
                            Dim OutF As String = OutputFilename

                            Dim FinalF As String = OutF

                            Dim TempF As String = Path.ChangeExtension(OutF, "pdf")

                            If BusyObject IsNot Nothing Then
                                BusyObject.BusyContent = $"Erzeuge {OutF}"
                            End If

                            ' All subjects are passed as one sequence, so the template loops over
                            ' _s itself instead of being rendered once per subject.
                            If TryRenderSingleWordDocument(DirectCast(Subjects(), IEnumerable(Of ITextScriptable)), MainPart(), ScaffoldDoc, MainOptions, FinalF) Then
                                If OutputFormat.HasFlag(OutputFormats.PDF) AndAlso PDFer.TryConvert(FinalF, TempF) Then
                                    If BusyObject IsNot Nothing Then
                                        BusyObject.BusyContent = $"Erzeuge PDF Datei aus {OutF}"
                                    End If
                                    info.GeneratedPDFFiles.Add(TempF)
                                    info.PDFFileCount += 1
                                    ' After conversion OutputFilename points to the PDF, so later
                                    ' prompts open the PDF rather than the .docx.
                                    OutputFilename = TempF
                                End If
                                If OutputFormat.HasFlag(OutputFormats.DocX) Then
                                    info.GeneratedDocXFiles.Add(FinalF)
                                    info.DocXFileCount += 1
                                End If
                            End If
                        End If
                    End Using
                End Using
            Catch ex As Exception
                log.Error(ex, "Error while rendering documents")
                info.CaughtException = ex
                info.Success = False
            End Try
            info.Success = True
            Return info

        End Function

        ''' <summary>
        ''' Entry point of the render command: keeps a busy overlay up for the whole run, asks for
        ''' the output location according to OutputMode and AfterRendering, generates, then either
        ''' opens the result directly (unattended) or reports through dialogs. Every early Return
        ''' leaves the Using block, so the overlay is removed in each case.
        ''' </summary>
        Public Async Sub RenderNowExecute(Optional ByVal unattended As Boolean = False)

            Using Blocker As BusyBlocker = AsyncInteraction(ProgressInteractor.Indeterminate("Generiere Dokumente", "fountain-pen", "Bitte warten Sie einen Augenblick, während die Dokumente erzeugt werden.", False))

                'Debug-Bremse:
                Await Task.Delay(50)

                Dim GenerationInfo As GenerationResultWrapper = Nothing


                ' Single-file mode needs a target file: a save dialog when saving to disk,
                ' suggested in the personal folder under a name rendered over all subjects;
                ' otherwise a temporary .docx.
                If OutputMode = TemplateMetaData.RenderMethods.SubjectsInSingleFile Then
                    If AfterRendering.HasFlag(TemplateMetaData.AfterRenderingActions.SaveToDisk) Then
                        Dim SuggestedOutputFilename As String = ""
                        Try
                            Dim SuggestedName As String = GetRenderedFileName(Nothing, "docx")
                            SuggestedOutputFilename = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), SuggestedName)
                        Catch ex As Exception
                            ' A failing name script loses only the suggestion; the dialog still
                            ' opens, with an empty default.
                            log.Warn(ex, "Error when building SuggestedFilename")
                            SuggestedOutputFilename = ""
                        End Try
                        OutputFilename = FileEncryption.ChooseFileToSave("docx Datei|*.docx", "als Word-Datei erzeugen", SuggestedOutputFilename)
                    Else
                        OutputFilename = FileHelper.GetTempFilePath("docx")
                    End If
                    ' An empty filename cancels the run before anything is generated.
                    If OutputFilename = "" Then
                        Return
                    End If
                Else
                    ' Per-subject output saved to disk goes to a chosen folder; MergeFiles asks
                    ' for the combined file up front and renders the parts into the temp folder;
                    ' attach-only runs also use the temp folder.
                    If OutputMode = TemplateMetaData.RenderMethods.OneFilePerSubject AndAlso AfterRendering.HasFlag(TemplateMetaData.AfterRenderingActions.SaveToDisk) Then
                        OutputDirectory = FileEncryption.ChooseFolder
                    ElseIf OutputMode = TemplateMetaData.RenderMethods.MergeFiles Then
                        Dim SuggestedFilename As String = "Zusammenfassung.docx"
                        Dim SuggestedOutputFilename As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), SuggestedFilename)

                        OutputFilename = FileEncryption.ChooseFileToSave("docx Datei|*.docx", "als kombinierte Word-Datei erzeugen", SuggestedOutputFilename)
                        If OutputFilename = "" Then
                            Return
                        End If
                        OutputDirectory = FileHelper.GetTempPath
                    Else
                        ' Files that are only attached are written to a working folder.
                        OutputDirectory = FileHelper.GetTempPath
                    End If

                    ' An empty folder, whichever branch set it, stops the run.
                    If OutputDirectory = "" Then
                        Return
                    End If
                End If

                GenerationInfo = Await GenerateNow()

                ' Unattended runs skip all dialogs and open the folder or the single file
                ' directly.
                If unattended Then
                    If OutputMode = TemplateMetaData.RenderMethods.OneFilePerSubject Then
                        FileHelper.TryOpen(OutputDirectory)
                    ElseIf OutputMode = TemplateMetaData.RenderMethods.SubjectsInSingleFile Then
                        FileHelper.TryOpen(OutputFilename)
                    ElseIf OutputMode = TemplateMetaData.RenderMethods.MergeFiles Then

                    End If
                Else
                    Await ReportResult(GenerationInfo)
                End If
            End Using
        End Sub

        ''' <summary>
        ''' Shows the follow-up after a run. When an exception was caught, even for a single
        ''' subject, only the exception text is shown and no merge or open prompt follows.
        ''' </summary>
        Private Async Function ReportResult(ByVal obj As GenerationResultWrapper) As Task
            If Not obj.Success Then
                Return
            End If
            If obj.CaughtException IsNot Nothing Then
                Dim R As InteractionChoices.InteractionChoice = Await WaitForInteraction(MessageboxInteractor.OkOnly("Ein Problem ist aufgetreten", "alert", obj.CaughtException.ToString))
                Return
            End If
            Try
                ' Without SaveToDisk the files were only attached, so the user just gets a
                ' notification with the .docx count.
                If AfterRendering.HasFlag(TemplateMetaData.AfterRenderingActions.SaveToDisk) Then
                    If OutputMode = TemplateMetaData.RenderMethods.OneFilePerSubject Then
                        ' For per-subject output the user may merge the files afterwards; the
                        ' combined name is suggested inside the output folder, and an empty choice
                        ' stops without merging.
                        Dim R As InteractionChoices.InteractionChoice = Await WaitForInteraction(MessageboxInteractor.YesNo($"{obj.DocXFileCount} Dateien wurden erzeugt", "check-underline-circle", "Möchten Sie die Dateien zu einer einzelnen Zusammenfassen?"))
                        If R.Is(InteractionChoices.InteractionChoice.InteractionResults.Yes) Then

                            Dim SuggestedFilename As String = "Zusammenfassung.docx"
                            Dim SuggestedOutputFilename As String = Path.Combine(OutputDirectory, SuggestedFilename)

                            OutputFilename = FileEncryption.ChooseFileToSave("docx Datei|*.docx", "Ergebnisse zusammenfassen", SuggestedOutputFilename)
                            ' An empty filename merges nothing.
                            If OutputFilename = "" Then
                                Return
                            End If
                            ' OutputDirectory is switched to the temp folder before merging; the
                            ' merged result goes to OutputFilename.
                            OutputDirectory = FileHelper.GetTempPath
                            Await MergeResultFilesNow(obj)
                        Else
                            FileHelper.TryOpen(OutputDirectory)
                        End If
                    ElseIf OutputMode = TemplateMetaData.RenderMethods.SubjectsInSingleFile Then
                        Dim R As InteractionChoices.InteractionChoice = Await WaitForInteraction(MessageboxInteractor.YesNo($"Die Datei wurde erzeugt", "check-underline-circle", $"Möchten Sie die Datei {OutputFilename} jetzt öffnen?"))
                        If R.Is(InteractionChoices.InteractionChoice.InteractionResults.Yes) Then
                            Try
                                FileHelper.TryOpen(OutputFilename)
                            Catch ex As Exception
                                log.Error(ex, "Fehler beim öffnen der Datei")
                            End Try
                        End If
                    ElseIf OutputMode = TemplateMetaData.RenderMethods.MergeFiles Then
                        ' The combined file name was already chosen in RenderNowExecute, so
                        ' merging starts without another dialog.
                        Await MergeResultFilesNow(obj)
                    End If
                Else
                    WPFServiceLocator.NotifyUser($"{obj.DocXFileCount} Dokumente wurden erzeugt und angehängt", "_ToastNotification")
                End If
            Catch ex As Exception
                log.Error(ex, "Fehler in der Nachbearbeitung")
            End Try
        End Function

        ''' <summary>
        ''' Merges the generated .docx files into OutputFilename in sorted path order rather than
        ''' subject order, e.g. B.docx and A.docx are merged as A then B, and then offers to open
        ''' the merged file. Generated PDFs are not included.
        ''' </summary>
        Private Async Function MergeResultFilesNow(ByVal obj As GenerationResultWrapper) As Task
            obj.GeneratedDocXFiles.Sort()
            MergeFiles(OutputFilename, obj.GeneratedDocXFiles, True)

            'Debug-Bremse:
            Await Task.Delay(1000)

            Dim R As InteractionChoices.InteractionChoice = Await WaitForInteraction(MessageboxInteractor.YesNo($"Die Datei wurde erzeugt", "check-underline-circle", $"Möchten Sie die Datei {OutputFilename} jetzt öffnen?"))
            If R.Is(InteractionChoices.InteractionChoice.InteractionResults.Yes) Then
                Try
                    FileHelper.TryOpen(OutputFilename)
                Catch ex As Exception
                    log.Error(ex, "Fehler beim öffnen der Datei")
                End Try
            End If
        End Function

        ''' <summary>
        ''' Shows the given message in an OK-only dialog, with the exception's full text as details.
        ''' </summary>
        Private Async Sub ReportFailure(ByVal message As String, ByVal ex As Exception)
            Dim R As InteractionChoices.InteractionChoice = Await WaitForInteraction(MessageboxInteractor.OkOnly(message, "alert", ex.ToString))
        End Sub
    End Class

End Namespace
