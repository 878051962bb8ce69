' Picks the data template for a file explorer item: file nodes get the file template and every
' other node type gets the folder template, both looked up through the container.
Imports System.Windows
Imports System.Windows.Controls
Imports pelnevio.Common.Utilities.FileTree
Imports pelnevio.Common.WPFControls.FileExplorer

Namespace FileExplorer
Public Class FileNodeTemplateSelector
    Inherits DataTemplateSelector

    Public Overloads Overrides Function SelectTemplate(item As Object, container As DependencyObject) As DataTemplate
        Try
            Dim fileNodeView = CType(item, FileNodeView)
            Return If(fileNodeView.FileNode.NodeType = IFileNode.NodeTypes.File,
                      FileExplorerControl.GetFileTemplate(container),
                      FileExplorerControl.GetFolderTemplate(container))

        Catch ex As Exception
            ' Items that are not FileNodeView, or any failed template lookup, fall back to the
            ' default selection.
            Return MyBase.SelectTemplate(item, container)
        End Try

    End Function
End Class
End Namespace
