' Wraps one stored attachment for WPF binding. It finds the attachment by id in a
' ViewDocumentAttachments collection and exposes upload, download and delete commands. The file
' dialogs and the delete confirmation come from three abstract hooks that a subclass supplies.
' ImageLoadingInfo fills those hooks with image dialogs and, when built from a
' ViewServiceProperty, writes each id change made by the user back into that property's value.
' Upload and delete both change the id through UpdateID, then clear the cached attachment and call
' LoadOrUpdate; command failures are logged and published through LastError.
Imports System.Linq.Expressions
Imports pelnevio.Common.DBAccess
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.todoService.Common.ViewModel.Helper
Imports pelnevio.todoService.WPFFramework.ViewModel
Imports Xceed.Words.NET

Partial Public Class ImageLoadingInfo
	Inherits AttachmentLoadingInfoBase

	''' <summary>
	''' The image field whose value is the attachment id (Nothing for general images).
	''' </summary>
	Private _Source As ViewServiceProperty

	''' Konstruktor für Dokument
	Public Sub New(source As ViewServiceProperty)
		MyBase.New(source.RootObject.Attachments, source.ServiceValue.FormattedValue)
		_Source = source
		' Only this constructor subscribes, so ids changed by upload or delete reach the property
		' value; the general-image constructor keeps them in _ID alone.
		AddHandler UpdatedByUser, AddressOf UpdateSourceValue
	End Sub

       ''' Konstruktor für allgemeine Bilder
       Public Sub New(att As ViewDocumentAttachments, id As String)
           MyBase.New(att, id)
       End Sub

       Private Sub UpdateSourceValue(sender As Object, arg As AttachmentUpdatedEventArgs)
           _Source.ServiceValue.Value = arg.newID
       End Sub

	Friend Overrides Function _ChooseFileToSave() As String
		' For an original name such as photo.png this gives "png", so the dialog filter becomes
		' "png Datei|*.png".
		Dim _Extension = IO.Path.GetExtension(MyAttachment.Target.OriginalFilename)?.TrimStart("."c)
		Return FileEncryption.ChooseFileToSave(String.Format("{0} Datei|*.{0}", _Extension), "Bild lokal abspeichern", "")
	End Function

	Friend Overrides Function _ConfirmDeletion() As Boolean
		Return MsgBox($"Das Bild {MyAttachment.Target.OriginalFilename} wird unwiderruflich gelöscht!", MsgBoxStyle.OkCancel, "Bild löschen") = MsgBoxResult.Ok
	End Function

	Friend Overrides Function _ChooseFileToLoad() As String
		Return FileEncryption.ChooseFile("Bilddateien|*.jpg;*.jpeg;*.bmp;*.gif;*.ico;*.png;*.wdp;*.tiff")
	End Function
End Class


   Partial Public MustInherit Class AttachmentLoadingInfoBase
       Inherits GalaSoft.MvvmLight.ObservableObject
       ''' <summary>
       ''' Marker id meaning no attachment; MyAttachment never looks it up, and a delete switches
       ''' the id to it.
       ''' </summary>
       Public Const EMPTYATTACHMENT = "#EMPTY#"

	Public ReadOnly Property UploadAttachmentCommand As New GalaSoft.MvvmLight.CommandWpf.RelayCommand(AddressOf SelectFileAndUpload)

	Public Event UpdatedByUser(sender As Object, arg As AttachmentUpdatedEventArgs)
       Public ReadOnly Property DownloadAttachmentCommand As New GalaSoft.MvvmLight.CommandWpf.RelayCommand(AddressOf SaveAttachment)
       Public ReadOnly Property DeleteAttachmentCommand As New GalaSoft.MvvmLight.CommandWpf.RelayCommand(AddressOf DeleteAttachment)

       ''' <summary>
       ''' Called after upload and delete; raises UpdatedByUser so subscribers can store the new id.
       ''' </summary>
       Private Sub UpdateID(newID As String)
           _ID = newID
           RaiseEvent UpdatedByUser(Me, New AttachmentUpdatedEventArgs With {.newID = newID})
       End Sub


       Public Sub New(att As ViewDocumentAttachments, id As String)
           _ID = id
           _Attachments = att
           LoadOrUpdate()
       End Sub

       Public ReadOnly Property Attachments As ViewDocumentAttachments
       ''' <summary>
       ''' Finds the attachment whose Target.Id equals _ID and caches it. It returns Nothing for the
       ''' marker id, a missing collection, no match or a lookup exception, and a Nothing result is
       ''' looked up again on the next read.
       ''' </summary>
       Public Overloads ReadOnly Property MyAttachment As ViewAttachment
           Get
               If _MyAttachment Is Nothing Then
                   Try
                       If _ID <> EMPTYATTACHMENT AndAlso
                           Attachments IsNot Nothing Then _MyAttachment = Attachments.AttachmentList.Value.FirstOrDefault(Function(a) a.Target.Id = _ID)
                   Catch ex As Exception
                       Return Nothing
                   End Try
               End If
               Return _MyAttachment
           End Get
       End Property
       Private _MyAttachment As ViewAttachment = Nothing

       Private _ID As String
       Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger)
       Public Class AttachmentUpdatedEventArgs
           Inherits EventArgs
           Public newID As String
       End Class

       Public Property AttachmentPath As String
           Get
               Return _AttachmentPath
           End Get
           Set(value As String)
               _AttachmentPath = value
               RaisePropertyChanged(NameOf(AttachmentPath))
           End Set
       End Property
       Private _AttachmentPath As String

       Public ReadOnly Property IsLoading As Boolean
           Get
               Return Status = ContentLoadingStates.Loading
           End Get
       End Property

       ''' <summary>
       ''' Starts as Loading; the setter also notifies IsLoading because that property is derived
       ''' from Status.
       ''' </summary>
       Public Property Status As ContentLoadingStates
           Set(value As ContentLoadingStates)
               _Status = value
               RaisePropertyChanged(NameOf(Status))
               RaisePropertyChanged(NameOf(IsLoading))
           End Set
           Get
               Return _Status
           End Get
       End Property
       Private _Status As ContentLoadingStates = ContentLoadingStates.Loading

       Public Property LastError As Exception
           Get
               Return _LastError
           End Get
           Set(value As Exception)
               _LastError = value
               RaisePropertyChanged(NameOf(LastError))
           End Set
       End Property
       Private _LastError As Exception

       Private Async Sub SelectFileAndUpload()
           Try
               If Attachments Is Nothing Then Exit Sub
               Dim newFilePath As String = _ChooseFileToLoad()
               ' An empty or Nothing path ends the upload without attaching anything, since VB
               ' string equality treats Nothing like an empty string.
               If newFilePath = "" Then Exit Sub
               Dim newAtt = Await Attachments.AttachAsync(newFilePath)
               ' The id is switched before the cache is cleared, so the next MyAttachment read
               ' finds the newly attached item.
               UpdateID(newAtt.Id)
               _MyAttachment = Nothing
               LoadOrUpdate()
           Catch ex As Exception
               log.Error(ex, "Error while creating PropertyAttachment")
               LastError = ex
           End Try
       End Sub

       ''' <summary>
       ''' Bild speichern
       ''' </summary>
       Private Async Sub SaveAttachment()
           ' The lookup and the dialog sit outside the Try, so only fetch and copy failures are
           ' logged and stored in LastError.
           If MyAttachment Is Nothing Then Exit Sub
           Dim FilePath As String = _ChooseFileToSave()
           If FilePath = "" Then Exit Sub
           Try
               ' Fetch yields a source path, which is copied over any existing file at the target;
               ' the target's folder is then opened.
               FileIO.FileSystem.CopyFile(Await MyAttachment.Target.Fetch, FilePath, True)
               FileHelper.TryOpen(IO.Path.GetDirectoryName(FilePath))
           Catch ex As Exception
               LastError = ex
               log.Error(ex, "Error while Saving PropertyAttachment locally")
           End Try
       End Sub

       Friend MustOverride Function _ChooseFileToSave() As String
       Friend MustOverride Function _ConfirmDeletion() As Boolean
       Friend MustOverride Function _ChooseFileToLoad() As String

       Private Async Sub DeleteAttachment()
           ' OrElse skips the confirmation prompt when there is no attachment to delete.
           If MyAttachment Is Nothing OrElse Not _ConfirmDeletion() Then Exit Sub
           Try
               Await MyAttachment.DeleteAsync
               ' Clearing the cache and switching to the marker id make MyAttachment return
               ' Nothing until a new upload.
               _MyAttachment = Nothing
               UpdateID(EMPTYATTACHMENT)
               LoadOrUpdate()
           Catch ex As Exception
               log.Error(ex, "Error while deleting PropertyAttachment")
               LastError = ex
           End Try
       End Sub

End Class
