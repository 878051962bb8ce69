' Minimal drop target: it highlights the target with DropTargetHighlightAdorner and reports Copy
' while dragging. On drop it only writes a debug log entry and leaves the data alone.
Imports System.Windows
Imports System.Windows.Controls
Imports pelnevio.Common.Extensions
Imports pelnevio.Common.Logging

Namespace Extensions


Public Class DefaultDropHandler
    Implements IDropTarget

    Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger)


    Public ReadOnly Property DropAdornerType As Type Implements IDropTarget.DropAdornerType
        Get
            Return GetType(DropTargetHighlightAdorner)
        End Get
    End Property

    Public Sub DragOver(DropInfo As DropInfo) Implements IDropTarget.DragOver
        ' This is set on every DragOver, whatever the source or data.
        DropInfo.Effects = DragDropEffects.Copy
    End Sub

    Public Sub Drop(DropInfo As DropInfo) Implements IDropTarget.Drop
        log.Debug("Default Drop Event fired", Nothing)


    End Sub
End Class
End Namespace
