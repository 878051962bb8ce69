Imports Effortless.Net.Encryption
Imports System.ComponentModel
Imports System.IO
Imports pelnevio.Common
Imports pelnevio.Common.Utilities

''' <summary>
''' Provides dialog helpers for choosing files and folders, plus a password-based scheme that
''' encrypts strings into individual files and bundles them into a password-protected zip archive.
''' TextFilePackage collects texts through Add in a temporary work folder, encrypting each with a
''' key derived from the password and salt. Save then writes a PackageInfoBase file holding the salt
''' and extension and zips everything. Reading goes through FromFile, which loads the info file from
''' the archive to recover the salt; Unpack then extracts and decrypts the files and deletes the
''' temporary folder. The zip password and the key both depend on the salt, so the salt in the info
''' file must match the one used when saving.
''' </summary>
Public Module FileEncryption
#Region "choosing file/folder for different tasks"
    ''' <summary>
    ''' gibt einen leeren String zurück, wenn abgelehnt
    ''' </summary>
    Function ChooseFile(filter As String) As String
        Dim ret As String = ""
        Dim ds As New Microsoft.Win32.OpenFileDialog
        ds.Filter = filter
        If ds.ShowDialog Then
            ret = ds.FileName
        End If
        ' Also returns empty when the chosen path does not exist, so callers get either an
        ' existing file or an empty string.
        If Not File.Exists(ret) Then Return ""
        Return ret
    End Function

    ''' <summary>
    ''' gibt einen leeren String zurück, wenn abgelehnt
    ''' </summary>
    Function ChooseFolder() As String
        Dim ret As String = ""
        Dim ds As New Ookii.Dialogs.Wpf.VistaFolderBrowserDialog
        If ds.ShowDialog Then
            ret = ds.SelectedPath
        End If
        ' An empty (cancelled) result passes through unchanged; a non-empty path that is not an
        ' existing folder is rejected.
        If Not ret = "" AndAlso Not Directory.Exists(ret) Then Return ""
        Return ret
    End Function

    ''' <summary>
    ''' gibt einen leeren String zurück, wenn abgelehnt
    ''' </summary>
    Function ChooseFileToSave(filter As String, title As String, Optional preChosen As String = "") As String
        Dim ret As String = ""
        Dim sd As New Microsoft.Win32.SaveFileDialog
        If Not preChosen = "" Then sd.FileName = preChosen
        sd.Filter = filter
        sd.Title = title
        If sd.ShowDialog Then
            ret = sd.FileName
        End If
        ' Asks for overwrite confirmation itself; answering No returns empty as if cancelled.
        If Not ret = "" AndAlso File.Exists(ret) AndAlso MsgBox("Die Datei existiert bereits, möchten Sie sie überschreiben?", MsgBoxStyle.YesNo, "Datei bereits vorhanden") = MsgBoxResult.No Then Return ""
        Return ret
    End Function
#End Region

    Function MakeKeyFile(filePath As String, salt As String, password As String) As Byte()
        ' Derives a 128-bit key from password and salt with one iteration, then writes the raw key
        ' bytes to filePath.
        Dim key = Bytes.GenerateKey(password, salt, Bytes.KeySize.Size128, 1)
        File.WriteAllBytes(filePath, key)
        Return key
    End Function

    Sub EncryptToFile(sourceString As String, filePath As String, key As Byte())
        ' A fresh IV is generated per call and saved beside the ciphertext as filePath plus ".iv",
        ' e.g. note1.txtenc and note1.txtenc.iv; decryption needs both files.
        Dim iv = Bytes.GenerateIV
        Dim encryptedString = Strings.Encrypt(sourceString, key, iv)
        File.WriteAllText(filePath, encryptedString)
        File.WriteAllBytes(filePath & ".iv", iv)
    End Sub

    ''' <summary>
    ''' dient der verschlüsselten Speicherung von Strings als zip-packet
    ''' </summary>
    Public Class TextFilePackage
        Private _Password As String
        Private _Ext As String
        Private _TargetPath As String
        Private _TempPath As String
        Private _Key As Byte()
        Private _Salt As String = ""
        Private _WorkPath As String = ""

        Private _Info As PackageInfoBase

        ''' <summary>
        ''' Reads only the info file from the archive to recover salt and extension; an empty result
        ''' and a parse failure both surface as the same ArgumentException.
        ''' </summary>
        Shared Function FromFile(FullZipFilePath As String, userPassword As String) As TextFilePackage
            Dim infodata As String = ZipFile.TryExtractInfoFile(FullZipFilePath)
            If infodata = "" Then Throw New ArgumentException("Archive is not a Backup File")
            Try
                Dim infofile = Utilities.ConfigFileBase.LoadFile(Of BackupInfoFile)(infodata)
                Return New TextFilePackage(userPassword, FullZipFilePath, infofile)
            Catch ex As Exception
                Throw New ArgumentException("Archive is not a Backup File", ex)
            End Try
        End Function


        ReadOnly Property Salt As String
            Get
                ' Created once on first use and then reused, so the key, the zip password and the
                ' saved info all see the same salt.
                If _Salt = "" Then _Salt = Strings.CreateSalt(20)
                Return _Salt
            End Get
        End Property

        Private ReadOnly Property WorkPath As String
            Get
                ' First access creates a new temp folder with a "work" subfolder; because Unpack
                ' clears _TempPath, a later access creates a fresh one.
                If _TempPath = "" Then
                    _TempPath = FileHelper.GetTempPath
                    _WorkPath = System.IO.Path.Combine(_TempPath, "work")
                    Directory.CreateDirectory(_WorkPath)
                End If
                Return _WorkPath
            End Get
        End Property


        Private Function KeyFilePath() As String
            Return Path.Combine(WorkPath, "package.key")
        End Function

        Private ReadOnly Property Key As Byte()
            Get
                ' First use writes package.key into the work folder, which is how the key gets
                ' into the archive that Unpack reads it from.
                If _Key Is Nothing Then
                    _Key = MakeKeyFile(KeyFilePath, Salt, _Password)
                End If
                Return _Key
            End Get
        End Property


        Private ReadOnly Property ZipPassword As String
            Get
                ' Opening the archive needs both the user password and the salt stored in the info
                ' file.
                Return Utilities.Sealable.MD5Hash(_Password & Salt)
            End Get
        End Property

        Public Property Info As PackageInfoBase
            Get
                Return _Info
            End Get
            Set(value As PackageInfoBase)
                _Info = value
            End Set
        End Property

        ''' <summary>
        ''' Reading constructor: sourcePath is the existing archive, and the salt comes from its
        ''' info file.
        ''' </summary>
        Sub New(password As String, sourcePath As String, info As PackageInfoBase)
            _TargetPath = sourcePath
            Me.Info = info
            _Password = password
            _Salt = info.Salt.Value
        End Sub

        Sub New(password As String, targetPath As String, Optional fileExtension As String = "txtenc")
            _Password = password
            _TargetPath = targetPath
            _Ext = fileExtension
        End Sub


        Private _UsedKeys As New HashSet(Of String)
        Public Sub Add(text As String, id As String)
            ' The check runs before anything is written, so a duplicate id leaves the work folder
            ' untouched.
            If _UsedKeys.Contains(id) Then Throw New ArgumentException("id must be unique")
            Dim tfn = Path.Combine(WorkPath, id & "." & _Ext)
            EncryptToFile(text, tfn, Key)
            _UsedKeys.Add(id)
        End Sub


        Function Unpack() As Dictionary(Of String, String)
            Dim ret As New Dictionary(Of String, String)
            Try
                ZipFile.ExtractZipFile(_TargetPath, ZipPassword, WorkPath)
                'iterate through files unzip
                Dim lKey = IO.File.ReadAllBytes(KeyFilePath)
                Dim di As New IO.DirectoryInfo(WorkPath)
                For Each fi In di.GetFiles
                    ' Only files with the stored extension are decrypted, which skips the ".iv"
                    ' companions. Results are keyed by file name including extension, e.g.
                    ' "note1.txtenc".
                    If fi.Extension.ToLower = "." & Info.Extension.Value.ToLower Then
                        Dim encstr = IO.File.ReadAllText(fi.FullName)
                        Dim iv = IO.File.ReadAllBytes(fi.FullName & ".iv")
                        Dim decrypetdString = Strings.Decrypt(encstr, lKey, iv)
                        ret(fi.Name) = decrypetdString
                    End If
                Next
            Finally
                ' Runs even when extraction or decryption fails, removing the extracted key and
                ' files and resetting WorkPath.
                If Not String.IsNullOrEmpty(_TempPath) AndAlso Directory.Exists(_TempPath) Then Directory.Delete(_TempPath, True)
                _TempPath = ""
            End Try
            Return ret
        End Function

        Public Sub Save(info As PackageInfoBase)
            ' Places the info file in the temp folder beside "work", so WorkPath must already have
            ' been used, e.g. by Add.
            info.SetSourcePackage(Me)
            With info
                .Salt.Value = Salt
                .Extension.Value = _Ext
                .Save()
            End With
            ' Passes the work folder and the info file path to CreateZipFile, then deletes the
            ' temp folder.
            ZipFile.CreateZipFile(_TargetPath, ZipPassword, WorkPath, info.FullPath)
            Directory.Delete(_TempPath, True)
        End Sub

        Public MustInherit Class PackageInfoBase
            Inherits Utilities.ConfigFileBase

            Public Const INFOFILENAME = "packageinfo.xml"

            Public Property Salt As ConfigEntryString
            Public Property Extension As ConfigEntryString

            Friend Sub SetSourcePackage(value As TextFilePackage)
                FullPath = Path.Combine(value._TempPath, INFOFILENAME)
            End Sub

            Protected Sub New()
                MyBase.New("")
                Salt = New ConfigEntryString With {.Type = ConfigEntryBase.ConfigEntryTypes.Normal}
                Extension = New ConfigEntryString With {.Type = ConfigEntryBase.ConfigEntryTypes.Normal}
            End Sub

            Public Overrides Sub _Save()
                ' Serializes the whole object, including the Salt and Extension entries, as XML at
                ' FullPath.
                Utilities.XMLHelper.SaveAsXMLFile(Me, FullPath)
            End Sub
        End Class

    End Class

End Module
