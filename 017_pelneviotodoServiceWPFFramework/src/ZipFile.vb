Imports System.IO
Imports ICSharpCode.SharpZipLib
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Core
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities

Module ZipFile
    Private ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger)

    ''' <summary>
    ''' Copies packageinfo.xml into the temp folder and returns its full path. It returns an
    ''' empty string when the entry is missing or reading fails; the error is logged as a
    ''' warning, not thrown.
    ''' </summary>
    Public Function TryExtractInfoFile(archiveFilenameIn As String) As String
        Dim tempFolder = FileHelper.GetTempPath

        Dim zf As Zip.ZipFile = Nothing
        Try
            Dim fs = IO.File.OpenRead(archiveFilenameIn)
            zf = New Zip.ZipFile(fs)

            Dim entry = zf.GetEntry("packageinfo.xml")
            If entry IsNot Nothing Then
                Dim entryFileName = entry.Name

                ' The unpacked length is available in the zipEntry.Size property.
                Dim buffer = New Byte(4096 - 1) {}

                Dim zipStream = zf.GetInputStream(entry)

                ' The entry name is used as is, so any folder part it carries inside the
                ' archive becomes a subfolder. An existing file at that path is overwritten.
                Dim fullZipToPath = Path.Combine(tempFolder, entryFileName)
                Dim directoryName = Path.GetDirectoryName(fullZipToPath)
                If directoryName.Length > 0 Then Directory.CreateDirectory(directoryName)

                ' Unzip file in buffered chunks. This is just as fast as unpacking 
                ' to a buffer the full size of the file and saving it.
                Using streamWriter = File.Create(fullZipToPath)
                    StreamUtils.Copy(zipStream, streamWriter, buffer)
                End Using

                Return fullZipToPath
            Else
                Return ""
            End If
        Catch ex As Exception
            log.Warn(ex, "Error while trying to read package")
            Return ""
        Finally
            If zf IsNot Nothing Then
                ' Setting IsStreamOwner before Close makes Close also dispose the FileStream
                ' opened above, which releases the archive file.
                zf.IsStreamOwner = True
                zf.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Extracts every file entry below outFolder, creating subfolders as needed and overwriting
    ''' existing files. Unlike TryExtractInfoFile, errors reach the caller.
    ''' </summary>
    Public Sub ExtractZipFile(archiveFilenameIn As String, password As String, outFolder As String)
        Dim zf As Zip.ZipFile = Nothing
        Try
            Dim fs = IO.File.OpenRead(archiveFilenameIn)
            zf = New Zip.ZipFile(fs)
            ' The trailing separator keeps the prefix test below from matching a sibling
            ' folder. For example, with base C:\out\ the path C:\output\x fails the test.
            Dim baseFolder = Path.GetFullPath(If(String.IsNullOrEmpty(outFolder), ".", outFolder))
            If Not baseFolder.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
                baseFolder &= Path.DirectorySeparatorChar
            End If
            ' A null or empty password leaves the archive password unset.
            If Not String.IsNullOrEmpty(password) Then
                zf.Password = password
                ' AES encrypted entries are handled automatically
            End If
            For Each zipEntry As ZipEntry In zf
                If Not zipEntry.IsFile Then
                    Continue For
                    ' Ignore directories
                End If
                Dim entryFileName As String = zipEntry.Name
                ' The unpacked length is available in the zipEntry.Size property.
                Dim buffer = New Byte(4096 - 1) {}
                ' 4K is optimum
                Dim zipStream = zf.GetInputStream(zipEntry)
                Dim fullZipToPath As String = Path.GetFullPath(Path.Combine(outFolder, entryFileName))
                ' Entries whose resolved path leaves the output folder, such as names with ..\
                ' parts, are logged and skipped instead of written.
                If Not fullZipToPath.StartsWith(baseFolder, StringComparison.OrdinalIgnoreCase) Then
                    log.Warn("Skipping package entry outside of the output folder: " & entryFileName)
                    Continue For
                End If
                Dim directoryName = Path.GetDirectoryName(fullZipToPath)
                If directoryName.Length > 0 Then Directory.CreateDirectory(directoryName)
                ' Unzip file in buffered chunks. This is just as fast as unpacking 
                ' to a buffer the full size of the file and saving it.
                Using streamWriter = File.Create(fullZipToPath)
                    StreamUtils.Copy(zipStream, streamWriter, buffer)
                End Using
            Next
        Finally
            If zf IsNot Nothing Then
                zf.IsStreamOwner = True
                ' Makes close also shut the underlying stream
                zf.Close()
                ' Ensure we release resources
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Writes the whole folderName tree first, then unCompressedFile as a root entry without a
    ''' password. outPathname is created or overwritten.
    ''' </summary>
    Public Sub CreateZipFile(outPathname As String, password As String, folderName As String, unCompressedFile As String)
        Dim fsOut As FileStream = File.Create(outPathname)
        Dim zipStream = New ZipOutputStream(fsOut)
        Try

        zipStream.SetLevel(3)  '0-9, 9 being the highest level of compression
        zipStream.Password = password ' optional. Null is the same as not setting.
        ' This is the number of characters cut from each full path to form its entry name.
        ' C:\pkg gives 6 + 1 = 7, so C:\pkg\a\b.txt becomes a\b.txt.
        Dim folderOffset = folderName.Length + (If(folderName.EndsWith("\"), 0, 1))
        CompressFolder(folderName, zipStream, folderOffset)
        ' Set password to empty string so the .uncompressed file does not have a password
        zipStream.Password = ""

        Dim info = New FileInfo(unCompressedFile)
        Dim fileName = Path.GetFileName(unCompressedFile)
        fileName = ZipEntry.CleanName(fileName)
        Dim entry = New ZipEntry(fileName)
        ' Time and size go into the entry header written by PutNextEntry, so they must be set
        ' before that call.
        entry.DateTime = info.LastWriteTime
        entry.Size = info.Length
        zipStream.PutNextEntry(entry)
        Dim buffer = New Byte(4096 - 1) {}
        Using fs As FileStream = File.OpenRead(unCompressedFile)
            StreamUtils.Copy(fs, zipStream, buffer)
        End Using
        zipStream.CloseEntry()
        Finally
        ' This makes Close also close fsOut.
        zipStream.IsStreamOwner = True
        zipStream.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Recurses into subfolders with the same folderOffset, so nested files keep their path
    ''' relative to the top folder. Empty folders produce no entry.
    ''' </summary>
    Private Sub CompressFolder(path As String, zipStream As ZipOutputStream, folderOffset As Integer)
        Dim files() As String = Directory.GetFiles(path)
        For Each filename As String In files
            Dim info = New FileInfo(filename)
            Dim entryName = filename.Substring(folderOffset)
            ' Makes the name in zip based on the folder
            entryName = ZipEntry.CleanName(entryName)
            ' Removes drive from name and fixes slash direction
            Dim entry = New ZipEntry(entryName)
            entry.DateTime = info.LastWriteTime
            ' Note the zip format stores 2 second granularity
            entry.Size = info.Length
            zipStream.PutNextEntry(entry)
            Dim buffer = New Byte(4096 - 1) {}
            Using fs = File.OpenRead(filename)
                StreamUtils.Copy(fs, zipStream, buffer)
            End Using
            zipStream.CloseEntry()
        Next

        Dim folders() As String = Directory.GetDirectories(path)
        For Each folder As String In folders
            CompressFolder(folder, zipStream, folderOffset)
        Next
    End Sub

End Module
