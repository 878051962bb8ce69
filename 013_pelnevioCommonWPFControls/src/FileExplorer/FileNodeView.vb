' Wraps an IFileNode from the file tree as a WPF view model for one tree row, holding selection,
' expansion and rename state and a lazily loaded, sorted collection of child views. Children are
' fetched asynchronously from the node on first access to ViewChildren, on the refresh command or
' on a URI-update message, and each one is added on the UI thread with the parent's current
' selection. Selecting a folder pushes the flag down through its loaded descendants and raises
' change notifications on the parent and on the browser's root node. Dropping onto a folder either
' uploads external files or moves another node. Renames, moves and uploads all go through the
' browser's Tree while the browser's IsBusy flag is set, and show a message box on failure.
Imports System.IO
Imports System.Windows.Media.Animation
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports GalaSoft.MvvmLight
Imports GalaSoft.MvvmLight.CommandWpf
Imports GalaSoft.MvvmLight.Messaging
Imports GalaSoft.MvvmLight.Threading
Imports GongSolutions.Wpf.DragDrop
Imports pelnevio.Common.Utilities.FileTree
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Input
Imports pelnevio.Common

Namespace FileExplorer
''' <summary>Represents a node in the file tree.</summary>
Public Class FileNodeView
    Inherits ViewModelBase
    Implements IDropTarget
    Implements IEquatable(Of FileNodeView)
#Region "actions"

    ''' <summary>
    ''' Common result of the asynchronous tree actions; OnActionCompleted reads only Success to
    ''' decide whether to show the failure message.
    ''' </summary>
    Public MustInherit Class ActionResultBase
        Protected _Result As Boolean

        Protected Sub New(result As Boolean)
            _Result = result
        End Sub

        Public Overridable ReadOnly Property Success As Boolean
            Get
                Return _Result
            End Get
        End Property
    End Class

    Public Class MoveResult
        Inherits ActionResultBase

        Public Sub New(result As Boolean)
            MyBase.New(result)
        End Sub
    End Class

    Public Class DeleteResult
        Inherits ActionResultBase

        Public Sub New(result As Boolean)
            MyBase.New(result)
        End Sub
    End Class

    Public Class UploadResult
        Inherits ActionResultBase

        Private _FilesCopied As Integer

        Public ReadOnly Property FilesCopied As Integer
            Get
                Return _FilesCopied
            End Get
        End Property

        ''' <summary>
        ''' Success means at least one file was copied: a result of 0 gives Success False, while 3
        ''' gives Success True with FilesCopied 3.
        ''' </summary>
        Public Sub New(uploadResult As Integer)
            MyBase.New(uploadResult > 0)
            _FilesCopied = uploadResult
        End Sub
    End Class

    Public Class RenameResult
        Inherits ActionResultBase

        ''' <summary>
        ''' Success means the returned string is not empty.
        ''' </summary>
        Public Sub New(renameResult As String)
            MyBase.New(renameResult <> "")
        End Sub
    End Class

#End Region

#Region "fields"
    ''' <summary>This is the wrapped data node</summary>
    Private _FileNode As IFileNode

    ''' <summary>Parent node of this node</summary>
    Private _Parent As FileNodeView

    ''' <summary>Browser that shows the tree</summary>
    Private _Browser As FileBrowserView

    Private _DragHandler As IDragSource

    ''' <summary>Is this node in editing mode, i.e. the user is currently renaming it?</summary>
    Private _IsRenaming As Boolean

    ''' <summary>Stores the old file name during the rename process.</summary>
    Private _OldName As String
    ''' <summary>Is this node selected?</summary>
    Private _IsSelected As Boolean = False

    ''' <summary>Is this node expanded?</summary>
    Private _IsExpanded As Boolean = False

    ''' <summary>Name of this file/folder</summary>
    Private _FileName As String

    ''' <summary>Sorted view of the child nodes</summary>
    Private _ChildView As CollectionViewSource

    ''' <summary>Is this node currently loaded?</summary>
    Private _Unloaded As Boolean = True

    Private _ViewChildren As ObservableCollection(Of FileNodeView)

    ''' <summary>
    ''' The command reloads the children directly; RefreshChildren does not use its message
    ''' argument, so Nothing is passed.
    ''' </summary>
    Private _RefreshCommand As ICommand = New RelayCommand(Sub() RefreshChildren(Nothing))
#End Region

#Region "u/i interface"

    Public ReadOnly Property FileNode As IFileNode
        Get
            Return _FileNode
        End Get
    End Property

    Public ReadOnly Property Parent As FileNodeView
        Get
            Return _Parent
        End Get
    End Property

    Public Sub New(fileNode As IFileNode, browser As FileBrowserView, parent As FileNodeView)
        _FileNode = fileNode
        _Parent = parent
        _FileName = fileNode.Name
        _Browser = browser
        _ViewChildren = New ObservableCollection(Of FileNodeView)()

        ' The node's absolute URI is the messenger token, so only UriUpdatedMessages sent with
        ' that exact URI make this view reload its children.
        Messenger.Default.Register(Of IUriProvider.UriUpdatedMessage)(Me, fileNode.UriInfo.Uri.AbsoluteUri, AddressOf RefreshChildren)
    End Sub

    ''' <summary>Get a handler that allows drag and drop for this element.</summary>
    Public ReadOnly Property DragHandler As IDragSource
        Get
            ' A payload that implements IDragSource supplies its own drag behaviour; otherwise
            ' every read of this property creates a new DefaultDragHandler.
            If FileNode.UriInfo.Payload IsNot Nothing AndAlso TypeOf FileNode.UriInfo.Payload Is IDragSource Then
                _DragHandler = CType(FileNode.UriInfo.Payload, IDragSource)
            Else
                _DragHandler = New DefaultDragHandler
            End If
            Return _DragHandler
        End Get
    End Property


    ''' <summary>Is this node in editing mode, i.e. the user is currently renaming it?</summary>
    Public Property IsRenaming As Boolean
        Get
            Return _IsRenaming
        End Get
        Set(value As Boolean)
            MyBase.Set(Function() IsRenaming, _IsRenaming, value)
        End Set
    End Property

    Public Property IsSelected As Boolean
        Get
            Return _IsSelected
        End Get
        Set(payload As Boolean)
            ' Each node keeps its own selection flag. Setting it on a folder also passes the value
            ' down to every loaded descendant.
            If FileNode.NodeType = IFileNode.NodeTypes.File Then

                MyBase.Set(Function() IsSelected, _IsSelected, payload)
            Else
                MyBase.Set(Function() IsSelected, _IsSelected, payload)
                SelectAll(payload)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sets each child's backing field through Set, which raises that child's change notification
    ''' without running its IsSelected setter, so the recursion into the child is done here
    ''' explicitly. Reading ViewChildren can start loading unloaded children; those arrive later and
    ''' copy the selection in OnChildrenLoaded.
    ''' </summary>
    Private Sub SelectAll(value As Boolean)
        For Each Child As FileNodeView In ViewChildren
            Child.Set(Function() Child.IsSelected, Child._IsSelected, value)
            Child.SelectAll(value)
        Next
        ' Runs once per folder level of the recursion, so ancestors and the root are notified
        ' repeatedly during a large selection.
        OnSelectionChanged()
    End Sub

    Private Sub OnSelectionChanged()
        If Parent IsNot Nothing Then
            Parent.RaisePropertyChanged("SelectedNodes")
            Parent.RaisePropertyChanged("AnySelected")
        End If
        _Browser.RootNode.RaisePropertyChanged("AllSelectedNodes")
    End Sub

    Public ReadOnly Property AnySelected As Boolean
        Get
            ' Looks only at direct children, not deeper descendants.
            Return ViewChildren.Any(Function(v) v.IsSelected)
        End Get
    End Property

    Public ReadOnly Property MySelectedNodes As List(Of FileNodeView)
        Get
            Return (From Child As FileNodeView In ViewChildren
                    Where Child.IsSelected).ToList()

        End Get
    End Property
    ''' <summary>
    ''' Appends this node's selected direct children, then recurses depth-first into every child.
    ''' For a root with selected folder A containing selected a1, and selected B, the list is A, B,
    ''' a1. The node itself is never added.
    ''' </summary>
    Private Sub CollectAllSelectedNodes(previousNodes As List(Of FileNodeView))


        previousNodes.AddRange(MySelectedNodes)

        ' recurse through all children of this node that we have loaded
        ' and retrieve selected nodes
        For Each child In ViewChildren
            child.CollectAllSelectedNodes(previousNodes)
        Next
    End Sub


    Public ReadOnly Property AllSelectedNodes As List(Of FileNodeView)
        Get
            Dim previousNodes = New List(Of FileNodeView)
            CollectAllSelectedNodes(previousNodes)
            Return previousNodes
        End Get
    End Property


    Friend Sub Remove()
        ' A root node has no parent, so it is never removed here.
        If Parent IsNot Nothing Then Parent.ViewChildren.Remove(Me)
    End Sub

    ''' <summary>Is this node expanded?</summary>
    Public Property IsExpanded As Boolean
        Get
            Return _IsExpanded
        End Get
        Set(value As Boolean)
            ' Expansion is ignored for files, so a file row always stays collapsed.
            If FileNode.NodeType = IFileNode.NodeTypes.Folder Then
                MyBase.Set(Function() IsExpanded, _IsExpanded, value)
            End If
        End Set
    End Property

    ''' <summary>Name of this file/folder</summary>
    Public Property FileName As String
        Get
            Return _FileName
        End Get
        Set(ByVal value As String)
            ' The setter shows a placeholder at once and does not wait for TryRename, which
            ' replaces it with the new name when the tree reports success, or the old name otherwise.
            _OldName = _FileName
            MyBase.Set(Function() FileName, _FileName, "wird umbenannt...")
            ' TryRename is not awaited, so the setter returns while the rename is still running.
            TryRename(value)
        End Set
    End Property


    ''' <summary>
    ''' A drop target must be a folder and must not be the dragged node itself.
    ''' </summary>
    Private Function AcceptFileNode(draggedNode As FileNodeView) As Boolean

        Return (FileNode.NodeType = IFileNode.NodeTypes.Folder AndAlso
                False = EqualsFileNode(draggedNode))
    End Function

    Public Sub DragOver(dropInfo As IDropInfo) Implements IDropTarget.DragOver
        ' External file drops take precedence over node drags. Data of any other kind leaves
        ' Effects unchanged.
        If FileExplorerControl.GetFileDrops(dropInfo) IsNot Nothing Then
            dropInfo.Effects = DragDropEffects.Copy

        ElseIf TypeOf dropInfo.Data Is FileNodeView Then
            If AcceptFileNode(CType(dropInfo.Data, FileNodeView)) Then
                dropInfo.Effects = DragDropEffects.Move
            Else
                dropInfo.Effects = DragDropEffects.None
            End If
        End If
    End Sub

    Public Sub Drop(dropInfo As IDropInfo) Implements IDropTarget.Drop

        Dim f = FileExplorerControl.GetFileDrops(dropInfo)
        If f IsNot Nothing Then
            dropInfo.Effects = DragDropEffects.Copy
            ' IsBusy is cleared again in OnActionCompleted once the upload or move task finishes.
            _Browser.IsBusy = True
            Upload(f, FileNode).ContinueWith(AddressOf OnActionCompleted)

        ElseIf TypeOf dropInfo.Data Is FileNodeView _
            AndAlso AcceptFileNode(CType(dropInfo.Data, FileNodeView)) Then
            _Browser.IsBusy = True
            Move(CType(dropInfo.Data, FileNodeView).FileNode, FileNode) _
                .ContinueWith(AddressOf OnActionCompleted)

        End If
    End Sub

    ''' <summary>
    ''' Runs as a task continuation, not on the UI thread. Faulted or cancelled tasks, and completed
    ''' tasks with Success False, all reach the message box, which is marshalled to the UI thread.
    ''' </summary>
    Private Sub OnActionCompleted(t As Task(Of ActionResultBase))
        _Browser.IsBusy = False

        If t.Status = TaskStatus.RanToCompletion Then
            Dim success = t.Result.Success
            If success Then Return
        End If
        DispatcherHelper.CheckBeginInvokeOnUI(Sub() MessageBox.Show("Aktion fehlgeschlagen."))
    End Sub


    ''' <summary>Sorted view of the child nodes</summary>
    Public ReadOnly Property ChildView As ICollectionView
        Get
            If _ChildView Is Nothing Then
                ' Live sorting keeps the view ordered when a child's display name changes after it
                ' was added; setting Source reads ViewChildren and so starts loading the children.
                _ChildView = New CollectionViewSource With {
                    .Source = ViewChildren,
                    .IsLiveSortingRequested = True
                }

                _ChildView.SortDescriptions.Add(New ComponentModel.SortDescription("FileNode.UriInfo.Payload.Value.DisplayName", ComponentModel.ListSortDirection.Ascending))
            End If
            Return _ChildView.View
        End Get
    End Property

    ''' <summary>Child nodes</summary>
    Public ReadOnly Property ViewChildren As ObservableCollection(Of FileNodeView)
        Get
            ' The flag is cleared before loading starts so that repeated reads during the
            ' asynchronous load do not start it again. The collection may still be empty when it
            ' is returned.
            If _Unloaded Then
                _Unloaded = False
                GetChildrenFromModel()
            End If
            Return _ViewChildren
        End Get
    End Property

    Public ReadOnly Property RefreshCommand As ICommand
        Get
            Return _RefreshCommand
        End Get
    End Property

    Private Sub RefreshChildren(arg As IUriProvider.UriUpdatedMessage)
        _Unloaded = False
        ' Clears first so that reloaded children replace the old ones rather than being appended
        ' to them.
        _ViewChildren.Clear()
        GetChildrenFromModel()
    End Sub

    Private Sub GetChildrenFromModel()
        Me.FileNode.GetChildrenAsnyc().ContinueWith(AddressOf OnChildrenLoaded)
    End Sub

    Private Sub OnChildrenLoaded(obj As Task(Of IEnumerable(Of IFileNode)))
        ' A faulted or cancelled load sets _Unloaded back to True, so the next read of
        ' ViewChildren retries the load.
        If obj.Status = TaskStatus.RanToCompletion Then

            For Each child In obj.Result
                ' Copies the loop variable so each queued UI action adds its own child. The adds
                ' are queued to the UI thread because the bound ObservableCollection must be
                ' changed there.
                Dim child1 = child
                DispatcherHelper.CheckBeginInvokeOnUI(Sub() _ViewChildren.Add(New FileNodeView(child1, _Browser, Me) With {.IsSelected = IsSelected}))
            Next
        Else
            _Unloaded = True
        End If
    End Sub

#End Region

    Public Overrides Function Equals(obj As Object) As Boolean
        ' Two views are equal when their wrapped FileNodes are equal; any other object is compared
        ' by the base class.
        If TypeOf obj Is FileNodeView Then
            Return EqualsFileNode(CType(obj, FileNodeView))
        Else
            Return MyBase.Equals(obj)
        End If
    End Function

    Public Function EqualsFileNode(other As FileNodeView) As Boolean Implements IEquatable(Of FileNodeView).Equals
        Return FileNode.Equals(other.FileNode)
    End Function

#Region "model interface"

    ''' <summary>
    ''' A rename of a.txt to b.txt first shows the placeholder. A non-empty result from RenameNode
    ''' sets b.txt, while an empty result or an exception restores a.txt and shows the message. The
    ''' Finally block clears IsBusy on both paths, including the early Return.
    ''' </summary>
    Private Async Function TryRename(ByVal strNewName As String) As Task
        ' Renaming fertig
        IsRenaming = False
        _Browser.IsBusy = True
        Try
            Dim result = Await _Browser.Tree.RenameNode(FileNode, strNewName)
            ' An empty result means the rename failed.
            If result <> "" Then
                ' The displayed name becomes the requested name, not the string returned by
                ' RenameNode.
                Me.Set(Function() FileName, _FileName, strNewName)
                Return
            End If
        Catch ex As Exception
        Finally
            _Browser.IsBusy = False
        End Try
        ' A failed rename restores the old name and tells the user, as for other failed actions.
        Me.Set(Function() FileName, _FileName, _OldName)
        DispatcherHelper.CheckBeginInvokeOnUI(Sub() MessageBox.Show("Aktion fehlgeschlagen."))
    End Function

    Private Async Function Move(fromNode As IFileNode, toNode As IFileNode) As Task(Of ActionResultBase)
        ' Wraps the Boolean from MoveNode so that moves share OnActionCompleted with uploads.
        Return New MoveResult(Await _Browser.Tree.MoveNode(fromNode, toNode))
    End Function


    Private Async Function Upload(files As IEnumerable(Of String), toNode As IFileNode) _
        As Task(Of ActionResultBase)
        ' InsertFiles returns a count of copied files, which UploadResult turns into Success.
        Return New UploadResult(Await _Browser.Tree.InsertFiles(files, toNode))
    End Function


#End Region
End Class

End Namespace
