' Base view model for the attachment list of a service object. Loaded collections live in one
' shared dictionary keyed by _AttachmentCollectionID, so instances with the same ID see the same
' lazily loaded list. Once a value is set, the class subscribes to that collection's changes and
' forwards them to an overridable hook, and it unsubscribes before any reload. Files chosen in a
' dialog or passed as paths become attachments, are wrapped, and are appended to the list on the
' UI thread.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Collections.Specialized
Imports GalaSoft.MvvmLight.CommandWpf
Imports GalaSoft.MvvmLight.Threading
Imports pelnevio.Common.DBAccess
Imports pelnevio.Common.DBAccess.CosmosDBAccessProvider
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.ServiceAttachments
Imports pelnevio.todoService.Model.NET.Interface

Namespace ViewModel
Partial Public MustInherit Class ViewAttachmentsBase
    Inherits ViewServiceModelBase

    ''' <summary>
    ''' Shared, so every instance and derived class logs through one logger.
    ''' </summary>
    Protected Shared log As New pelnevio.Common.Logging.LogService(NLog.LogManager.GetCurrentClassLogger)

    Protected Overrides Function _PathSegment() As String
        Return "_attachments"
    End Function

    ''' <summary>
    ''' Only reports whether a value is present when called; the function awaits nothing, so it
    ''' completes synchronously.
    ''' </summary>
    Public Async Function AssertLoaded() As Task(Of Boolean)
        Return AttachmentList.Value IsNot Nothing
    End Function

    Protected Overrides Function _GetIndex() As Integer
        Return Integer.MaxValue
    End Function

    Private Shared ReadOnly Property AttachmentLists As Dictionary(Of String, NewAsyncValueBase(Of ObservableCollection(Of ViewAttachment)))
        Get
            ' Created on first access and kept for the process lifetime.
            If _AttachmentLists Is Nothing Then _AttachmentLists = New Dictionary(Of String, NewAsyncValueBase(Of ObservableCollection(Of ViewAttachment)))
            Return _AttachmentLists
        End Get
    End Property

    Public ReadOnly Property AttachmentList As NewAsyncValueBase(Of ObservableCollection(Of ViewAttachment))
        Get
            ' The first access for an ID creates the async value with LoadAttachments as its
            ' loader and hooks its PropertyChanged. Later accesses return the same object,
            ' including from other instances with that ID, and those instances do not hook it.
            If Not AttachmentLists.ContainsKey(_AttachmentCollectionID) Then
                AttachmentLists(_AttachmentCollectionID) = New NewAsyncValueBase(Of ObservableCollection(Of ViewAttachment))(AddressOf LoadAttachments)
                AddHandler AttachmentLists(_AttachmentCollectionID).PropertyChanged, AddressOf AsyncValueChangedHandler
            End If

            Return AttachmentLists(_AttachmentCollectionID)
        End Get
    End Property

    Private Sub AsyncValueChangedHandler(sender As Object, e As PropertyChangedEventArgs)
        ' Each property change of the async value re-attaches the collection listener, so a
        ' freshly set Value starts being observed.
        StartListening()
    End Sub

    Private Function LoadAttachments() As Task(Of ObservableCollection(Of ViewAttachment))
        ' Detaching first stops the old collection's events from reaching the hook while a new
        ' list loads.
        StopListening()
        Return _LoadAttachments()
    End Function

    Protected Sub StartListening()
        Try
            ' Before loading finishes, Value is Nothing and nothing is subscribed.
            If AttachmentList IsNot Nothing AndAlso AttachmentList.Value IsNot Nothing Then
                AddHandler AttachmentList.Value.CollectionChanged, AddressOf _CollectionChangedHandler
                _IsListening = True
            End If
        Catch ex As Exception
            log.Warn(ex, "Error while trying to listen to collection changes")
        End Try

    End Sub

    Protected Sub StopListening()
        ' The flag keeps RemoveHandler from running when nothing was attached.
        If _IsListening Then
            RemoveHandler AttachmentList.Value.CollectionChanged, AddressOf _CollectionChangedHandler
            _IsListening = False
        End If
    End Sub

    Private Sub _CollectionChangedHandler(sender As Object, e As NotifyCollectionChangedEventArgs)
        CollectionChangedHandler(sender, e)
    End Sub

    ''' <summary>
    ''' Empty by default; derived classes override it to react to additions and removals.
    ''' </summary>
    Protected Overridable Sub CollectionChangedHandler(sender As Object, e As NotifyCollectionChangedEventArgs)

    End Sub

    Protected Overridable Function WrapAttachment(att As ServiceAttachment) As ViewAttachment
        ' No descriptor is passed; the ViewAttachment constructor registers the new item as this
        ' list's child.
        Return New ViewAttachment(att, Me, Nothing)
    End Function


    Sub New(root As ViewServiceObject)
        MyBase.New(root, Nothing)
    End Sub

    Private _IsListening As Boolean = False


    Private _IsOpenedInPane As Boolean = False
    Public Property IsOpenedInPane As Boolean
        Get
            Return _IsOpenedInPane
        End Get
        Set(value As Boolean)
            ' Setting the same value raises no notification.
            If value = _IsOpenedInPane Then Exit Property
            _IsOpenedInPane = value
            RaisePropertyChanged(NameOf(IsOpenedInPane))
        End Set
    End Property

    Private _AttachNewFileCommand As New RelayCommand(AddressOf AttachFileExecute)
    Public ReadOnly Property AttachNewFileCommand As RelayCommand
        Get
            Return _AttachNewFileCommand
        End Get
    End Property

    Private Async Sub AttachFileExecute()
        Dim filePath As String = ""

        Try
            filePath = FileEncryption.ChooseFile("Alle Dateien (*.*)|*.*")
            ' An empty path means the dialog was cancelled.
            If filePath = "" Then Exit Sub

            Await AttachAsync(filePath)
        Catch ex As Exception
            ' Errors are logged rather than rethrown because this Async Sub has no caller to
            ' receive them.
            log.Warn(ex, "Error while attaching {0}", Function() {filePath})
        End Try

    End Sub

    Public Async Function AttachMultiple(newFilePaths As IEnumerable(Of String)) As Task(Of IEnumerable(Of ServiceAttachment))
        Dim result As New List(Of ServiceAttachment)
        ' Files are attached one after another in input order; a failed creation adds Nothing to
        ' the result.
        For Each newFilePath In newFilePaths
            result.Add(Await AttachAsync(newFilePath))
        Next

        Return result
    End Function

    Public Async Function AttachAsync(pathToNewFile As String) As Task(Of ServiceAttachment)
        Dim att = Await CreateNewAttachmentAsync(pathToNewFile)
        If att IsNot Nothing Then
            Dim wrapped = WrapAttachment(att)
            ' Off the UI thread the add is only queued, so the item may not be in the list yet
            ' when the attachment is returned.
            DispatcherHelper.CheckBeginInvokeOnUI(Sub() AttachmentList.Value.Add(wrapped))
            Return att
        Else
            log.Warn("Attachment could not be created")
            Return Nothing
        End If

    End Function

    Private _OpenInPaneCommand As RelayCommand = New RelayCommand(AddressOf OpenInPaneExecute)
    Public ReadOnly Property OpenInPaneCommand As RelayCommand
        Get
            Return _OpenInPaneCommand
        End Get
    End Property


End Class
End Namespace
