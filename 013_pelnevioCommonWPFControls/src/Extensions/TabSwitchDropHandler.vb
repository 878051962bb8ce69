' Drop target for tab headers that selects a TabItem while something is dragged over it, so the
' user can reach that tab's content during the drag. It reports Move, clears the indicator icon,
' uses DropTargetEmptyAdorner, and does nothing on drop.
Imports System.Windows
Imports System.Windows.Controls

Namespace Extensions


Public Class TabSwitchDropHandler
    Implements IDropTarget

    Public Sub DragOver(DropInfo As DropInfo) Implements IDropTarget.DragOver
        DropInfo.Effects = DragDropEffects.Move
        DropInfo.IndicatorIcon = ""

        Try
            Dim tab As TabItem = TryCast(DropInfo.Target, TabItem)

            Dim ctrl As TabControl = TryCast(tab.Parent, TabControl)

            ' Assigning only when the tab differs avoids setting SelectedItem again on every
            ' DragOver.
            If Not tab.Equals(ctrl.SelectedItem) Then
                ctrl.SelectedItem = tab
            End If

        Catch ex As Exception

        End Try
    End Sub

    Public Sub Drop(DropInfo As DropInfo) Implements IDropTarget.Drop

    End Sub

    Public ReadOnly Property DropAdornerType As Type Implements IDropTarget.DropAdornerType
        Get
            Return GetType(DropTargetEmptyAdorner)
        End Get
    End Property
End Class
End Namespace
