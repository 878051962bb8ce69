' Wraps a file tree in a bindable view model that a file explorer view can use. The constructor
' builds the root node view from the tree's root and passes itself in, so nodes can reach these
' commands. The delete commands pass each node view's underlying file node to the tree's
' asynchronous delete. Rename only flips a node's editing flag, and IsBusy raises change
' notification through the base class.
Imports System.ComponentModel
Imports System.Windows.Input
Imports GalaSoft.MvvmLight
Imports GalaSoft.MvvmLight.CommandWpf
Imports pelnevio.Common.Utilities.FileTree

Namespace FileExplorer
Public Class FileBrowserView
    Inherits ViewModelBase

    Private _Tree As IFileTree
    Public ReadOnly Property Tree As IFileTree
        Get
            Return _Tree
        End Get
    End Property

    Private _RootNode As FileNodeView

    Public ReadOnly Property RootNode() As FileNodeView
        Get
            Return _RootNode
        End Get
    End Property

    ''' <summary>
    ''' The tree must not be Nothing, because its Root is read at once to build the root node view.
    ''' </summary>
    Public Sub New(tree As IFileTree)
        Me._Tree = tree
        _RootNode = New FileNodeView(tree.Root, Me, Nothing)
    End Sub

#Region "Delete"
    Private _DeleteCommand As ICommand = New RelayCommand(Of FileNodeView)(AddressOf DeleteCommandExecute)
    Public ReadOnly Property DeleteCommand As ICommand
        Get
            Return _DeleteCommand
        End Get
    End Property

    ''' <summary>
    ''' Async Sub means the command returns before the deletion finishes, and the caller never sees
    ''' its exceptions.
    ''' </summary>
    Private Async Sub DeleteCommandExecute(node As FileNodeView)
        Await Tree.DeleteAsync(node.FileNode)
    End Sub

    Private _DeleteManyCommand As ICommand = New RelayCommand(Of IEnumerable(Of FileNodeView))(AddressOf DeleteManyCommandExecute)
    Public ReadOnly Property DeleteManyCommand As ICommand
        Get
            Return _DeleteManyCommand
        End Get
    End Property

    ''' <summary>
    ''' Deletes run one at a time, each awaited before the next starts, so an exception stops the
    ''' remaining nodes from being deleted.
    ''' </summary>
    Private Async Sub DeleteManyCommandExecute(nodes As IEnumerable(Of FileNodeView))
        For Each node In nodes
            Await Tree.DeleteAsync(node.FileNode)
        Next
    End Sub
#End Region

#Region "Rename"
    Private _RenameCommand As ICommand = New RelayCommand(Of FileNodeView)(
        Sub(node)
            ' Running the command again on the same node turns rename mode back off.
            node.IsRenaming = Not node.IsRenaming
        End Sub)

    Public ReadOnly Property RenameCommand As ICommand
        Get
            Return _RenameCommand
        End Get
    End Property

#End Region

    Private _IsBusy As Boolean
    Public Property IsBusy As Boolean
        Get
            Return _IsBusy
        End Get
        Set(value As Boolean)
            ' The base Set raises PropertyChanged only when the new value differs from the stored
            ' one.
            MyBase.Set(Of Boolean)(Function() IsBusy, _IsBusy, value)
        End Set
    End Property

End Class
End Namespace
