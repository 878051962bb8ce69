' Restores a backup package into a target Cosmos database. FromZipFile opens the package and
' builds the view with the package's info, the package itself and the target. PackedDocuments
' unpacks the package on demand, wrapping each entry as a parsed JSON document, so Package must be
' set before that value is first loaded. The upload command creates the target anew and then puts
' the documents one by one. Any upload failure is only logged.
Imports pelnevio.Common.Logging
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
Imports NLog
Imports Newtonsoft.Json.Linq

Namespace ViewModel
Public Class DatabaseRestoreView
    Inherits DatabaseBackupViewBase

    Private Shared ReadOnly log As LogService = New LogService(LogManager.GetCurrentClassLogger())


    ''' <summary>
    ''' Opens the archive with the password its backup was made with and builds a view around its
    ''' backup info. Any failure is logged and rethrown as FrameworkException with the original as
    ''' the inner exception.
    ''' </summary>
    Public Shared Function FromZipFile(pathToZip As String, password As String,
                                       target As CosmosDBBase) As DatabaseRestoreView
        Try
            Dim pkg = FileEncryption.TextFilePackage.FromFile(pathToZip, password)
            ' CType throws if the package info is not a BackupInfoFile, and that error is wrapped
            ' like any other.
            Dim res As New DatabaseRestoreView(CType(pkg.Info, BackupInfoFile), WPFServiceLocator.ViewWorkspace.WorkspaceContext) With {
                .Package = pkg,
                .TargetDB = target
                }
            Return res
        Catch ex As Exception
            log.Warn(ex, "Error while Restoring Database", Nothing)
            Throw New FrameworkException("Konnte Zip-Datei nicht lesen", ex)
        End Try

    End Function


    ''' <summary>
    ''' No can-execute check is given, so the command is always enabled.
    ''' </summary>
    Private _UploadNowCommand As RelayCommand = New RelayCommand(AddressOf StartUpload)
    Public ReadOnly Property UploadNowCommand() As RelayCommand
        Get
            Return _UploadNowCommand
        End Get
    End Property

    Private _Package As FileEncryption.TextFilePackage
    Public Property Package() As FileEncryption.TextFilePackage
        Get
            Return _Package
        End Get
        Set(value As FileEncryption.TextFilePackage)
            _Package = value
        End Set
    End Property

    Private _TargetDB As CosmosDBBase
    Public Property TargetDB() As CosmosDBBase
        Get
            Return _TargetDB
        End Get
        Set(value As CosmosDBBase)
            _TargetDB = value
        End Set
    End Property

    Public Sub New(modelObject As BackupInfoFile, displayContext As WorkspaceContext, Optional desc As ViewModelDescriptorBase = Nothing)
        MyBase.New(modelObject, displayContext, desc)
    End Sub


    ''' <summary>
    ''' Holds a copy of one backed-up document, prepared for upload to another store.
    ''' </summary>
    Public Class DocWrapper
        Private _JO As Newtonsoft.Json.Linq.JObject
        Public Sub New(jo As Newtonsoft.Json.Linq.JObject)
            ' Copies the JObject so that the removals below leave the caller's object intact.
            _JO = New Newtonsoft.Json.Linq.JObject(jo)
            ' The id must be read before it is removed two lines below.
            _ID = _JO.GetValue("id").Value(Of String)
            ' The store's timestamp and id are stripped before upload, so the target store gives
            ' the document its own; ID keeps the backed-up id for display.
            _JO.Remove("_ts")
            _JO.Remove("id")
        End Sub

        Public ReadOnly Property ID() As String
        Public ReadOnly Property Content() As String
            Get
                ' Shows "leer" when there is no object; otherwise shows the JSON with _ts and id
                ' already stripped.
                Return If(_JO Is Nothing, "leer", _JO.ToString())
            End Get
        End Property

        Public Async Function UploadToAsync(db As CosmosDBBase) As Task(Of Integer)
            ' Returns -1 when there is no document, otherwise whatever PutDocumentAsync returns.
            If _JO Is Nothing Then Return -1
            Return Await db.PutDocumentAsync(_JO)
        End Function
    End Class

    Private Async Sub StartUpload()
        Try
        Await TargetDB.CreateNewAsync(-1)

        ' Each upload is awaited before the next starts, so documents go up in package order. An
        ' exception stops all the remaining uploads.
        For Each docUploader In PackedDocuments.Value
            Dim res = Await docUploader.UploadToAsync(TargetDB)
        Next
        Catch ex As Exception
            log.Warn(ex, "Error while Restoring Database", Nothing)
        End Try

    End Sub

    Public ReadOnly Property PackedDocuments() As New NewAsyncValueBase(Of List(Of DocWrapper))(AddressOf _LoadDocumentsFromPackage)
    Private Async Function _LoadDocumentsFromPackage() As Task(Of List(Of DocWrapper))
        Dim res As New List(Of DocWrapper)
        ' Unpacking runs on a worker thread to keep the UI responsive. Only the unpacked texts are
        ' used; their keys are ignored.
        Dim files = Await Task.Run(Function() Package.Unpack())
        For Each f In files.Values
            ' Parse throws on text that is not a JSON object, which fails the whole load.
            res.Add(New DocWrapper(Newtonsoft.Json.Linq.JObject.Parse(f)))
        Next
        Return res
    End Function

End Class
End Namespace
