' Backs up every document of a source Cosmos database into a single file protected by ZipPassword.
' ChooseFilenameCommand picks the target file, and its default name comes from Source, so Source
' must be set first. SaveNowCommand is enabled once a file and a password are given. It streams
' each document through AddAsync into a fresh TextFilePackage and saves that package together with
' the backup info. Progress goes out through the base class's CurrentCount and CurrentStep, and
' _IsBusy blocks a second run while one is active.
Imports System
Imports pelnevio.Common.DBAccess
Imports pelnevio.Common.ObjectDefinitions
Imports pelnevio.Common.ObjectModel
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.Utilities.XMLHelper
Imports pelnevio.Common.ViewModel
Imports pelnevio.Common.WPFControls
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.todoService.DBAccess
Imports pelnevio.todoService.ViewModel
Imports GalaSoft.MvvmLight.CommandWpf
Imports System.Threading.Tasks

Namespace ViewModel
Public Class DatabaseBackupView
    Inherits DatabaseBackupViewBase

    Private _Source As CosmosDBBase
    Public Property Source As CosmosDBBase
        Get
            Return _Source
        End Get
        Set(value As CosmosDBBase)
            _Source = value
            ' Keeps the backup info's SourceDatabase in step with the source. The setter reads
            ' Target, which is why the constructor assigns Source only after the base constructor
            ' has run.
            Target.SourceDatabase.Value = _Source.ID
        End Set
    End Property

    Private _TargetFilename As String = ""
    Public Property TargetFilename As String
        Get
            Return _TargetFilename
        End Get
        Set(value As String)
            _TargetFilename = value
        End Set
    End Property

    Private _ZipPassword As String = ""
    Public Property ZipPassword As String
        Get
            Return _ZipPassword
        End Get
        Set(value As String)
            _ZipPassword = value
        End Set
    End Property

    Private _ChooseFilenameCommand As RelayCommand = New RelayCommand(AddressOf ChooseFileNameExecute)
    Public ReadOnly Property ChooseFilenameCommand() As RelayCommand
        Get
            Return _ChooseFilenameCommand
        End Get
    End Property

    Private Sub ChooseFileNameExecute()
        Dim Dlg = New Microsoft.Win32.SaveFileDialog()
        ' Proposes the source ID plus ".zip" as the name, so a source with ID "tasks" suggests
        ' "tasks.zip".
        Dlg.FileName = Source.ID & ".zip"
        Dlg.AddExtension = True
        Dlg.DefaultExt = ".zip"
        Dlg.Filter = "Zip Archive (.zip)|*.zip"
        Dim result As Boolean? = Dlg.ShowDialog()

        ' Ausgabe der Auswahl
        If result.GetValueOrDefault = True Then
            TargetFilename = Dlg.FileName
            ' The TargetFilename setter raises no change notification, so bindings are told here.
            RaisePropertyChanged("TargetFilename")
        End If
    End Sub


    Private _SaveNowCommand As RelayCommand = New RelayCommand(AddressOf SaveNowExecute, AddressOf SaveNowCanExecute)
    Public ReadOnly Property SaveNowCommand() As RelayCommand
        Get
            Return _SaveNowCommand
        End Get
    End Property

    Private BackupPackage As FileEncryption.TextFilePackage

    Private Function SaveNowCanExecute() As Boolean
        ' Needs a password of at least six characters: "abc123" (length 6) passes, "abc12" does
        ' not. Len of Nothing is 0.
        Return Not _IsBusy AndAlso TargetFilename <> "" AndAlso Len(ZipPassword) > 5
    End Function

    ''' <summary>
    ''' Callback that ForAllDocumentsAsync invokes once per document. It counts the document, stores
    ''' its text under its id, and returns an already completed task holding the text length.
    ''' </summary>
    Private Function AddAsync(id As String, text As String) As Task(Of Long)
        ' CurrentCount is read-only, so the protected field is incremented directly and the
        ' notification is raised by hand.
        _CurrentCount += 1
        RaisePropertyChanged("CurrentCount")
        CurrentStep = $"Verarbeite Eintrag {CurrentCount}"
        BackupPackage.Add(text, id)
        Return Task.FromResult(CLng(text.Length))
    End Function

    Private Async Sub SaveNowExecute()
        ' Set first so SaveNowCanExecute reports False during the run. The Finally block clears it
        ' on both success and failure.
        _IsBusy = True
        Try
            ' A new package per run, so entries from an earlier backup are never carried over.
            BackupPackage = New FileEncryption.TextFilePackage(ZipPassword, TargetFilename, "jsonenc")
            Target.BackupTime.Value = Date.Now.ToUniversalTime
            CurrentStep = "Lade Inhalte herunter..."
            Await _Source.ForAllDocumentsAsync(Of Long)(AddressOf AddAsync)
            RaisePropertyChanged("FileCount")
            RaisePropertyChanged("IsIndeterminate")
            CurrentStep = "Komprimiere und verschlüssele Daten"
            BackupPackage.Save(Target)
            Await Task.Delay(200)
            CurrentStep = "Backup erzeugt in " & TargetFilename
        Catch ex As Exception
            ' An Async Sub cannot be awaited by its caller, so errors are turned into the status
            ' text here instead of escaping.
            CurrentStep = "Fehler beim Backup: " & ex.Message
        Finally
            _IsBusy = False
        End Try
        ' Runs after both paths and shows whichever CurrentStep was set last, success or error.
        WPFServiceLocator.NotifyUser(CurrentStep, "_ToastNotification")
    End Sub

    Public Sub New(sourceDB As CosmosDBBase)
        MyBase.New(New BackupInfoFile, WPFServiceLocator.ViewWorkspace.WorkspaceContext())
        Source = sourceDB
    End Sub

End Class
End Namespace
