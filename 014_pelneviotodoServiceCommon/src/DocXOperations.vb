Imports Spire.Doc
Imports Xceed.Words.NET
Imports System.Text.RegularExpressions
Imports NPOI.OpenXml4Net.OPC
Imports pelnevio.Common.Logging
Imports SysO = System.IO
Imports Word = Microsoft.Office.Interop.Word

Public Module DocXOperations

    Private ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger())

    ''' <summary>
    ''' The lambda returns Task(Of String), so this call binds to the Func(Of String, Task(Of
    ''' String)) overload below rather than to itself.
    ''' </summary>
    Public Function ReplaceWordDocumentPartAsync(TargetPackage As OPCPackage, manipulation As Func(Of String, String)) As Task(Of Boolean)
        Return ReplaceWordDocumentPartAsync(TargetPackage, Function(x) Task.Run(Function() manipulation(x)))
    End Function

    ''' <summary>
    ''' One helper serves the whole batch, so with MicrosoftOffice a single Word instance converts
    ''' every file; each PDF is written next to its source with a .pdf extension.
    ''' </summary>
    Public Sub ToPDF(sourceFiles As IEnumerable(Of String), Optional conversionMethod As PDFConversionMethods = PDFConversionMethods.MicrosoftOffice)
        Using helper As New ConversionHelper(conversionMethod)
            For Each sourceFile In sourceFiles
                helper.Convert(sourceFile)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' An empty targetPath is passed on as is; Convert derives the PDF path from sourcePath.
    ''' </summary>
    Public Sub ToPDF(sourcePath As String, Optional targetPath As String = "", Optional conversionMethod As PDFConversionMethods = PDFConversionMethods.MicrosoftOffice)
        Using helper As New ConversionHelper(conversionMethod)
            helper.Convert(sourcePath, targetPath)
        End Using
    End Sub

    ''' <summary>
    ''' The Word application comes from the caller so one instance can export many documents.
    ''' </summary>
    Public Sub ExportAsPDF(word As Word.Application, sourcePath As Object, targetPath As String)
        Dim doc As Word.Document = word.Documents.Open(sourcePath)
        doc.Activate()
        doc.ExportAsFixedFormat(targetPath, Microsoft.Office.Interop.Word.WdExportFormat.wdExportFormatPDF)
    End Sub

    Public Sub Dump(path As String)
        DocX.Load(path)
    End Sub

    ''' <summary>
    ''' Files are appended in the order given; with insertPageBreak a section page break follows
    ''' every file, including the last one.
    ''' </summary>
    Public Sub MergeFiles(outFile As String, filenames As IEnumerable(Of String), Optional insertPageBreak As Boolean = True)
        Try
            Using target As DocX = DocX.Create(outFile, DocumentTypes.Document)
                For Each filename In filenames
                    ' Each source is disposed as soon as its content has been inserted, so only
                    ' one source is held open at a time.
                    Using source As DocX = DocX.Load(filename)
                        target.InsertDocument(source, True)
                    End Using
                    If insertPageBreak Then
                        target.InsertSectionPageBreak(False)
                    End If
                Next
                ' Nothing reaches outFile until this Save; an exception earlier in the loop leaves
                ' no merged content.
                target.Save()
            End Using
        Catch ex As Exception
            ' Errors are logged and thrown on, so the caller does not report a missing or
            ' incomplete output file as written.
            log.Error(ex, "Error while merging Word Files", Nothing)
            Throw
        End Try
    End Sub

    Public Class ConversionHelper
        Implements IDisposable

        Private _Method As PDFConversionMethods
        ''' <summary>
        ''' Stays Nothing until a MicrosoftOffice conversion needs Word; Dispose checks it to decide
        ''' whether there is anything to quit.
        ''' </summary>
        Private _WordApp As Word.Application
        Private disposedValue As Boolean

        Public Sub New(method As PDFConversionMethods)
            _Method = method
        End Sub

        ''' <summary>
        ''' Creating Word lazily keeps LibreOffice and Spire conversions from starting it; once
        ''' created, every later Word conversion reuses the same instance.
        ''' </summary>
        Private ReadOnly Property WordApp As Word.Application
            Get
                If _WordApp Is Nothing Then
                    _WordApp = New Word.Application()
                End If
                Return _WordApp
            End Get
        End Property

        ''' <summary>
        ''' Logs both paths and returns False instead of throwing, so a caller can carry on with the
        ''' remaining files.
        ''' </summary>
        Public Function TryConvert(sourcePath As String, Optional targetPath As String = "") As Boolean
            Try
                Convert(sourcePath, targetPath)
                Return True
            Catch ex As Exception
                log.Warn(ex, "Error converting {0} to PDF {1}", Function() New Object() {sourcePath, targetPath})
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Example: sourcePath "C:\a\report.docx" with no targetPath gives "C:\a\report.pdf".
        ''' PDFConversionMethods.None matches no Case, so for it the call writes nothing.
        ''' </summary>
        Public Sub Convert(sourcePath As String, Optional targetPath As String = "")
            If targetPath = "" Then
                targetPath = SysO.Path.ChangeExtension(sourcePath, ".pdf")
            End If
            Select Case _Method
                Case PDFConversionMethods.LibreOffice
                    ConvertDocxToPdfLibreInterop(sourcePath, targetPath)
                Case PDFConversionMethods.MicrosoftOffice
                    ExportAsPDF(WordApp, sourcePath, targetPath)
                Case PDFConversionMethods.Spire
                    ConvertDocxToPdfSpire(sourcePath, targetPath)
            End Select
        End Sub

        Private Sub ConvertDocxToPdfLibreInterop(sourcePath As String, targetPath As String)
            Call New LibreOfficeLibrary.DocumentConverter().ConvertToPdf(sourcePath, targetPath, Nothing)
        End Sub

        Private Sub ConvertDocxToPdfSpire(sourcePath As String, targetPath As String)
            ' Using releases the Spire document even when loading or saving throws.
            Using doc As New Spire.Doc.Document()
                doc.LoadFromFile(sourcePath)
                doc.SaveToFile(targetPath, Spire.Doc.FileFormat.PDF)
            End Using
        End Sub

        ''' <summary>
        ''' disposedValue makes repeated Dispose calls quit Word at most once; Quit(False) closes
        ''' Word without saving open documents, and the cast to Word._Application picks the Quit
        ''' method rather than the Quit event of the same name.
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not disposedValue Then
                If disposing AndAlso _WordApp IsNot Nothing Then
                    CType(_WordApp, Word._Application).Quit(False)
                End If
            End If
            disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
        End Sub
    End Class

    Public Class ObjectReplacer
        Private _TemplatePath As String
        Private _OutPath As String
        Private _SourceObject As ServiceModel.ServiceObject
        Private _CustomReplacements As CustomReplacements

        Private Const RegExString As String = "#todo<(.*?)>"
        Private Const ReReplacer As String = "#todo<{0}>"

        ''' <summary>
        ''' Keys is filled by the first pass and removes duplicates; Replacements holds only the
        ''' keys for which a value was found.
        ''' </summary>
        Private Keys As New HashSet(Of String)
        Private Replacements As New Dictionary(Of String, String)

        Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger())

        Public Sub New(templatePath As String, outPath As String, sourceObject As ServiceModel.ServiceObject, Optional customReplacements As CustomReplacements = Nothing)
            _CustomReplacements = customReplacements
            _TemplatePath = templatePath
            _OutPath = outPath
            _SourceObject = sourceObject
        End Sub

        ''' <summary>
        ''' Runs synchronously and returns an already completed task. For each key the custom list
        ''' is tried first; a tag missing there throws KeyNotFoundException, the inner Catch
        ''' swallows it and useField stays True, so the labelled field of the source object is used
        ''' instead. The returned count includes keys that got no value.
        ''' </summary>
        Private Function GetValuesAsync() As Task(Of Integer)
            Dim count As Integer = 0
            For Each key In Keys
                Try
                    Dim useField As Boolean = True
                    Try
                        If _CustomReplacements IsNot Nothing Then
                            Replacements(key) = _CustomReplacements.Replacement(key)
                            useField = False
                        End If
                    Catch ex As Exception
                    End Try
                    If useField Then
                        Dim field = _SourceObject.GetFirstChildByLabel(Of Definition.DefinitionFieldBase)(key)
                        If field IsNot Nothing Then
                            ' The label lookup returns a definition type, so the value goes
                            ' through CObj before the cast to ServiceModel.Field to read its
                            ' formatted text.
                            Replacements(key) = DirectCast(CObj(field), ServiceModel.Field).FormattedValue
                        End If
                    End If
                Catch ex As Exception
                    log.Warn(ex, "Error while finding replacement Value for {0}", Function() New Object() {key})
                End Try
                count += 1
            Next
            Return Task.FromResult(count)
        End Function

        ''' <summary>
        ''' Keys without a value get their original tag back, so unresolved placeholders remain
        ''' visible in the output.
        ''' </summary>
        Private Function ReplaceMatches(path As String) As String
            If Replacements.ContainsKey(path) Then
                Return Replacements(path)
            Else
                Return String.Format(ReReplacer, path)
            End If
        End Function

        ''' <summary>
        ''' Returns the match unchanged, so the first pass only records the key and leaves the
        ''' document text as it was.
        ''' </summary>
        Private Function CollectMatches(path As String) As String
            Keys.Add(path)
            Return String.Format(ReReplacer, path)
        End Function

        Public Class CustomReplacement
            Public Tag As String
            Public Replacement As String
        End Class

        Public Class CustomReplacements
            Inherits List(Of CustomReplacement)

            ''' <summary>
            ''' Linear search in list order; with duplicate tags the first entry wins, and a missing
            ''' tag throws rather than returning Nothing.
            ''' </summary>
            Public Function Replacement(tag As String) As String
                For Each item As CustomReplacement In Me
                    If item.Tag = tag Then
                        Return item.Replacement
                    End If
                Next
                Throw New KeyNotFoundException(tag & " was not found")
            End Function
        End Class

        ''' <summary>
        ''' The order matters: the second ReplaceText depends on Replacements having been filled by
        ''' GetValuesAsync after the collecting pass. The result goes to _OutPath, so the template
        ''' is never overwritten; any failure is logged and reported as False.
        ''' </summary>
        Public Async Function ExecuteAsync() As Task(Of Boolean)
            Try
                Using doc = DocX.Load(_TemplatePath)
                    doc.ReplaceText(RegExString, AddressOf CollectMatches, False, RegexOptions.IgnoreCase)
                    Dim valueCount As Integer = Await GetValuesAsync()
                    doc.ReplaceText(RegExString, AddressOf ReplaceMatches, False, RegexOptions.IgnoreCase)
                    doc.SaveAs(_OutPath)
                End Using
                Return True
            Catch ex As Exception
                log.Warn(ex, "Error in Word Replacer", Nothing)
                Return False
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Reads document.xml whole as text, hands it to manipulation, and writes the result back into
    ''' the same part; the input stream is closed before the output stream is opened. Errors are
    ''' logged and rethrown, so True means the part was rewritten.
    ''' </summary>
    Public Async Function ReplaceWordDocumentPartAsync(TargetPackage As OPCPackage, manipulation As Func(Of String, Task(Of String))) As Task(Of Boolean)
        Dim newContent As String = Nothing
        Try
            Dim part As PackagePart = TargetPackage.GetPart(New Uri("/word/document.xml", UriKind.Relative))
            Using inStream = part.GetInputStream()
                Using reader As New SysO.StreamReader(inStream)
                    Dim content As String = Await reader.ReadToEndAsync()
                    newContent = Await manipulation(content)
                End Using
            End Using
            Using outStream = part.GetOutputStream()
                Using writer As New SysO.StreamWriter(outStream)
                    Await writer.WriteAsync(newContent)
                End Using
            End Using
        Catch ex As Exception
            log.Error(ex, "Replacing Mainpart Template", Nothing)
            Throw ex
        End Try
        Return True
    End Function

    Public Async Function GetMainPartRawAsync(TargetPackage As OPCPackage) As Task(Of String)
        ' Returns the main part's XML as text without changing the package.
        Using stream = TargetPackage.GetPart(New Uri("/word/document.xml", UriKind.Relative)).GetInputStream()
            Using reader As New SysO.StreamReader(stream)
                Return Await reader.ReadToEndAsync()
            End Using
        End Using
    End Function

    Public Async Function GetMainPartRawAsync(filepath As String) As Task(Of String)
        ' Opened read-only and closed in Finally, so the file is released even when reading fails.
        Dim package As OPCPackage = OPCPackage.Open(filepath, PackageAccess.READ)
        Dim result As String
        Try
            result = Await GetMainPartRawAsync(package)
        Finally
            package.Close()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' The Description attributes supply the display texts for each choice; None means no PDF is
    ''' produced.
    ''' </summary>
    Public Enum PDFConversionMethods As Integer
        <ComponentModel.Description("Keine PDF-Datei erzeugen")>
        None = 0
        <ComponentModel.Description("Mit LibreOffice")>
        LibreOffice = 1
        <ComponentModel.Description("Mit Microsoft Word")>
        MicrosoftOffice = 2
        <ComponentModel.Description("Mit Spire.Doc (max. 3 Seiten)")>
        Spire = 3
    End Enum

End Module
