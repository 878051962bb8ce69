' Wraps one InternalObjectBase record as a WPF workspace view-model. It offers commands to open,
' view, edit, save and delete the record, and acts as a drag source that supplies plain text. The
' constructor subscribes to DBItemMessages.Updated using the record's ID as the token, so each
' update raises a Target change and reloads the display name. Most derived views are built on
' first read and then kept: the class description, object types, child items, converted document
' and attachments. The shared NewDataClient is likewise built once and reused by every instance.
Imports System.Windows
Imports System.Windows.Input
Imports GongSolutions.Wpf.DragDrop
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.Utilities.Json
Imports pelnevio.Common.WPFControls
Imports pelnevio.Common.Collections
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Common.ViewModel

Imports pelnevio.todoService.DBAccess

Namespace ViewModel
    Public Class ViewInternalObjectBase
        Inherits ConfirmableObservableViewModelBase(Of InternalObjectBase)
        Implements IValueSetter
        Implements GongSolutions.Wpf.DragDrop.IDragSource
        Implements pelnevio.todoService.Common.ViewModel.IViewModel(Of InternalDBDocument)

        Private Shared ReadOnly log As LogService = New LogService(NLog.LogManager.GetCurrentClassLogger())

        Private Shared bCreated As Boolean = False

        Public Property Library As InternalLibrary
        ''' <summary>
        ''' The four document commands do no work themselves. Each one passes this instance and a
        ''' command type to ViewDeveloperWorkspace.DevDocumentCommand.Send.
        ''' </summary>
        Public ReadOnly Property CloseThisDocumentCommand As ICommand = New GalaSoft.MvvmLight.CommandWpf.RelayCommand(Sub() ViewDeveloperWorkspace.DevDocumentCommand.Send(Me, ViewDeveloperWorkspace.DevDocumentCommand.CommandTypes.CloseThis))
        Public ReadOnly Property CloseAllDocumentsCommand As ICommand = New GalaSoft.MvvmLight.CommandWpf.RelayCommand(Sub() ViewDeveloperWorkspace.DevDocumentCommand.Send(Me, ViewDeveloperWorkspace.DevDocumentCommand.CommandTypes.CloseAll))
        Public ReadOnly Property CloseAllButThisDocumentCommand As ICommand = New GalaSoft.MvvmLight.CommandWpf.RelayCommand(Sub() ViewDeveloperWorkspace.DevDocumentCommand.Send(Me, ViewDeveloperWorkspace.DevDocumentCommand.CommandTypes.CloseAllButThis))
        Public ReadOnly Property OpenThisDocumentCommand As ICommand = New GalaSoft.MvvmLight.CommandWpf.RelayCommand(Sub() ViewDeveloperWorkspace.DevDocumentCommand.Send(Me, ViewDeveloperWorkspace.DevDocumentCommand.CommandTypes.SelectOrOpen))

        ''' <summary>
        ''' Both the type and the ID must agree. For example, a plain string equal to
        ''' Target.ObjectID still returns False, because the DatabaseObjectIdentity check fails
        ''' first.
        ''' </summary>
        Public Overrides Function MatchID(id As Object) As Boolean
            If id Is Nothing Then Return False
            Return TypeOf id Is DatabaseObjectIdentity AndAlso TryCast(id, DatabaseObjectIdentity).DocumentID = Target.ObjectID
        End Function

        Sub New(modelObject As InternalObjectBase, displayContext As WorkspaceContext, desc As pelnevio.todoService.ViewModel.ViewModelDescriptorBase)
            MyBase.New(modelObject, displayContext, desc)
            ' _ID is stored before registering because it is the messenger token. Only Updated
            ' messages sent with this token reach OnUpdated.
            _ID = modelObject.ObjectID

            WPFServiceLocator.Messenger.Register(Of DBItemMessages.Updated)(Me, _ID, AddressOf OnUpdated)
        End Sub

        ''' <summary>
        ''' Subclasses override this to supply the parent ID that _MakeNewItem gives to new items.
        ''' The base returns a fixed value.
        ''' </summary>
        Friend Overridable Function _GetProjectID() As String
            Return "00000000-0000-0000-0000-000000000000"
        End Function

        Private Function SetProjectID(targetObject As InternalDBDocument) As Task(Of Boolean)
            Dim dbDocument As InternalDBDocument = targetObject
            dbDocument.WrappedObject.ParentID = _GetProjectID()

            Return Task.FromResult(True)
        End Function

        Private _ClassDescription As ClassDescription
        Public ReadOnly Property ClassDescription As ClassDescription
            Get
                If _ClassDescription Is Nothing Then
                    Try
                        ' Reads a shared property named ClassDescriptionProperties from Target's
                        ' runtime type; GetValue(Nothing) reads it as static. If the type has no
                        ' such property, GetProperty returns Nothing and the call throws, so the
                        ' Catch substitutes ClassDescription.Unknown.
                        _ClassDescription = Target.GetType().GetProperty("ClassDescriptionProperties").GetValue(Nothing)
                    Catch ex As Exception
                        _ClassDescription = todoService.ClassDescription.Unknown
                    End Try


                End If

                Return _ClassDescription

            End Get
        End Property

        Protected Overrides Function _GetDisplayIcon() As String
            Try
                ' If reading the icon name throws, the fixed "help-rhombus" icon is shown instead.
                Return ClassDescription.IconName
            Catch ex As Exception
                Return "help-rhombus"
            End Try

        End Function

        Protected Overrides Function _GetDisplayName() As Task(Of String)
            Return Task.FromResult(Target.ToString())
        End Function

        Private _ObjectTypes As IEnumerable(Of ViewInternalObjectItem)
        Public ReadOnly Property ObjectTypes As IEnumerable(Of ViewInternalObjectItem)
            Get
                If _ObjectTypes Is Nothing Then
                    ' Select is deferred, so only the query is cached. Each enumeration builds
                    ' fresh ViewInternalObjectItem instances from ClassDescription.Classes.
                    _ObjectTypes = ClassDescription.Classes.Values.Select(Function(Desc) New ViewInternalObjectItem(Desc, Me))
                End If
                Return _ObjectTypes
            End Get
        End Property

        Private Shared _NewDataClient As ServiceDB
        Public Shared ReadOnly Property NewDataClient As ServiceDB
            Get
                If _NewDataClient Is Nothing Then
                    Dim configClient As New WPFServiceLocator.SystemDBConfiguration
                    configClient.DatabaseName = "todo.service"
                    configClient.LegacyMode = False

                    _NewDataClient = New ServiceDB(configClient,
                                                   TodoServiceLocator.GetService(Of IOfflineCache(Of String))(),
                                                   Nothing)
                End If


                Return _NewDataClient
            End Get
        End Property

        Private _ConvertedDocument As InternalDBDocument
        Public ReadOnly Property ConvertedDocument As InternalDBDocument
            Get
                ' Built once from Target and reused by both RawJson and the IViewModel Model, so
                ' they always see the same wrapper object.
                If _ConvertedDocument Is Nothing Then
                    _ConvertedDocument = New InternalDBDocument(MyBase.Target)
                End If

                Return _ConvertedDocument
            End Get
        End Property

        Private _RawJson As New AsyncString(AddressOf GetRawJson)
        Public ReadOnly Property RawJson As AsyncString
            Get
                Return _RawJson
            End Get
        End Property

        Private Function GetRawJson() As Task(Of String)
            Return Task.FromResult(ConvertedDocument.ToDoc.Data.ToString)
        End Function

        Protected Overrides Function Match(pattern As SearchPattern) As Double
            ' A hit on the display name or the description scores 1 at once. Otherwise the loop
            ' calls Matches on each child, so a parent scores 1 whenever any descendant matches;
            ' otherwise the result is 0.
            If pattern.MatchUserText(Me.DisplayName.Value) OrElse
                pattern.MatchUserText(Me.Target.Description) Then
                Return 1
            End If

            For Each subItem In SubItems
                ' Child items that are not ViewInternalObjectBase are skipped by the search.
                Dim projectItem = TryCast(subItem, ViewInternalObjectBase)
                If projectItem IsNot Nothing AndAlso projectItem.Matches(pattern) > 0 Then Return 1

            Next


            Return 0
        End Function


        Private _SubItems As InternalObjectCollectionViewSource
        Public ReadOnly Property SubItems As ComponentModel.ICollectionView
            Get
                ' Filters Library.Objects down to the items whose parent is this record. Library
                ' must be set before the first read, or the Source assignment throws.
                If _SubItems Is Nothing Then
                    _SubItems = New InternalObjectCollectionViewSource With {
                        .Source = Library.Objects,
                        .ParentID = Target.ObjectID
                    }
                End If
                Return _SubItems.View
            End Get
        End Property

        ''' <summary>
        ''' The Boolean parameter picks the flow. True confirms against the main view model, showing
        ''' the display name. False confirms against this view-model with empty text and closes it
        ''' before deleting.
        ''' </summary>
        Private _DeleteCommand As New GalaSoft.MvvmLight.CommandWpf.RelayCommand(Of Boolean)(AddressOf DeleteExcute)
        Public ReadOnly Property DeleteCommand As GalaSoft.MvvmLight.CommandWpf.RelayCommand(Of Boolean)
            Get
                Return _DeleteCommand
            End Get
        End Property

        Private _Attachments As ViewDocumentAttachments
        Public ReadOnly Property Attachments As ViewDocumentAttachments
            Get
                If _Attachments Is Nothing Then
                    ' Uses this record's ID together with the shared ServiceDB and the
                    ' InternalObjectAttachments service.
                    _Attachments = New ViewDocumentAttachments(Target.ObjectID, TodoServiceLocator.ServiceDB, WPFServiceLocator.InternalObjectAttachments, Nothing)
                End If

                Return _Attachments
            End Get
        End Property

        ''' <summary>
        ''' The Boolean parameter is the edit flag; True opens the new view in edit mode.
        ''' </summary>
        Private _ViewCommand As New GalaSoft.MvvmLight.CommandWpf.RelayCommand(Of Boolean)(AddressOf ExecuteViewCommand2)
        Public ReadOnly Property ViewCommand As GalaSoft.MvvmLight.CommandWpf.RelayCommand(Of Boolean)
            Get
                Return _ViewCommand
            End Get
        End Property


        Private _SaveCommand As New GalaSoft.MvvmLight.CommandWpf.RelayCommand(AddressOf SaveExecute)
        Public ReadOnly Property SaveCommand As GalaSoft.MvvmLight.CommandWpf.RelayCommand
            Get
                Return _SaveCommand
            End Get
        End Property

        ''' <summary>
        ''' CanExecute holds only while Target is a FrameworkUser, and TestAccessExecute checks the
        ''' type again before running.
        ''' </summary>
        Public ReadOnly Property TestAccessCommand As GalaSoft.MvvmLight.CommandWpf.RelayCommand = New GalaSoft.MvvmLight.CommandWpf.RelayCommand(AddressOf TestAccessExecute, Function() TypeOf Target Is FrameworkUser)
        Private ReadOnly Property IViewModel_Model As InternalDBDocument Implements IViewModel(Of InternalDBDocument).Model
            Get
                Return ConvertedDocument
            End Get
        End Property

        Function SetValue(path As String, value As Object) As String Implements IValueSetter.SetValue
            Return ID
        End Function

        ''' <summary>
        ''' Subclasses return the text to drag. The base returns an empty string, which makes
        ''' StartDrag leave dragInfo unset.
        ''' </summary>
        Public Overridable Function GetDragText() As String
            Return ""
        End Function

        Public Sub StartDrag(dragInfo As IDragInfo) Implements IDragSource.StartDrag
            Dim FullText = GetDragText()
            ' Only non-empty text sets the Text format, the data and the Copy effect.
            If FullText <> "" Then
                dragInfo.DataFormat = DataFormats.GetDataFormat(DataFormats.Text)
                dragInfo.Data = FullText
                dragInfo.Effects = DragDropEffects.Copy
            End If
        End Sub

        Public Function CanStartDrag(dragInfo As IDragInfo) As Boolean Implements IDragSource.CanStartDrag
            Return True
        End Function

        Public Sub Dropped(dropInfo As IDropInfo) Implements IDragSource.Dropped
        End Sub

        Public Sub DragDropOperationFinished(operationResult As DragDropEffects, dragInfo As IDragInfo) Implements IDragSource.DragDropOperationFinished
        End Sub

        Public Sub DragCancelled() Implements IDragSource.DragCancelled
        End Sub

        ''' <summary>
        ''' Logs the exception and returns True, which reports it to the drag-drop library as
        ''' handled.
        ''' </summary>
        Public Function TryCatchOccurredException(exception As Exception) As Boolean Implements IDragSource.TryCatchOccurredException
            log.Warn(exception, "Exception Occurrde when Dragging")
            Return True
        End Function

        ''' <summary>
        ''' Because this is an Async Sub, the messenger cannot await it, and any exception from
        ''' LoadAsync does not reach the sender.
        ''' </summary>
        Private Async Sub OnUpdated(obj As DBItemMessages.Updated)
            log.Debug("Object was Updated")
            RaisePropertyChanged("Target")
            Await DisplayName.LoadAsync()

        End Sub

        Friend Async Function _MakeNewItem(t As Type) As Task(Of InternalObjectBase)
            ' Makes a new identity for type t, asks InternalObjectCache to create a document for
            ' its DefinitionID, then sets ParentID from _GetProjectID so overrides decide where
            ' the new item belongs.
            Dim newID = DatabaseObjectIdentity.MakeNew(t)
            Dim newDoc = Await todoService.Common.TodoServiceLocator.GetService(Of todoService.Common.InternalObjectCache).CreateNewAsync(newID.DefinitionID)
            Dim clientDoc As InternalDBDocument = newDoc
            clientDoc.WrappedObject.ParentID = _GetProjectID()
            Return clientDoc.WrappedObject

        End Function

        Private Async Sub DeleteExcute(obj As Boolean)
            If obj Then
                If Await MessageboxInteractor.ConfirmDelete(WPFServiceLocator.MainViewModel, DisplayName.Value) Then
                    CommitDelete()
                End If
            Else
                If Await MessageboxInteractor.ConfirmDelete(Me, "") Then
                    ' Closes the view before deleting the record.
                    OnClosed()
                    CommitDelete()
                End If
            End If

        End Sub

        Public Overrides Async Sub CommitDelete()
            ' Deletes by ObjectID through the shared ServiceDB. This is an Async Sub, so callers
            ' continue before the delete finishes.
            Await pelnevio.todoService.Common.TodoServiceLocator.ServiceDB.DeleteAsync(Target.ObjectID)
        End Sub

        Private Async Sub ExecuteViewCommand2(edit As Boolean)
            Dim newView As ViewModelBase = Await TodoServiceLocator.ViewModelFactory.CreateNewAsync(Target)
            If edit Then newView.DisplayMode = Common.Enumerations.DisplayModes.Edit
            WPFServiceLocator.CallIntoView(newView)

        End Sub

        Private Async Sub SaveExecute()
            ' The display name is refreshed before the save. The save wraps Target in a new
            ' InternalDBDocument rather than the cached ConvertedDocument and stores it as
            ' DocumentStati.Current. Afterwards the project browser refreshes the record's parent.
            Await DisplayName.RefreshAsync()

            Await TodoServiceLocator.GetService(Of todoService.Common.InternalObjectCache).Save(New InternalDBDocument(Target), DocumentStati.Current)

            ProjectBrowserView.Singleton.RefreshProject(Target.ParentID)
        End Sub

        Private Async Sub TestAccessExecute()
            If TypeOf Target Is FrameworkUser Then
                Try
                    ' The access info is written to debug output as indented JSON, and a message
                    ' box points the user there. Any failure is logged rather than shown.
                    Dim aInfo = Await TodoServiceLocator.ServiceDB.GetUserAccessInfoAsync(Target)
                    System.Diagnostics.Debug.WriteLine(Newtonsoft.Json.JsonConvert.SerializeObject(aInfo, Newtonsoft.Json.Formatting.Indented))
                    MsgBox("See Debug Output")
                Catch ex As Exception
                    log.Error(ex, "Error while getting AccessInfo")
                End Try
            End If
        End Sub

    End Class

End Namespace
