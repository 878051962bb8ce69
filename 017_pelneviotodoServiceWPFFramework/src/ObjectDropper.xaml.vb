' Drop target that accepts only ViewServiceObject items whose Definition.ID equals
' AcceptDefinitions. DragOver sets the feedback, highlighting the target and allowing a copy on a
' match. Drop writes the item's display name into DisplayText.
Imports System.Windows
Imports GongSolutions.Wpf.DragDrop

Imports pelnevio.todoService.Definition
Imports pelnevio.todoService.WPFFramework.ViewModel

Public Class ObjectDropper
    Implements IDropTarget

    Public Shared ReadOnly DisplayTextProperty As DependencyProperty =
        DependencyProperty.Register(
            "DisplayText", GetType(String), GetType(ObjectDropper), New PropertyMetadata(Nothing))

    Public Property DisplayText As String
        Get
            Return GetValue(DisplayTextProperty)
        End Get
        Set(ByVal value As String)
            SetValue(DisplayTextProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Only ViewServiceObject data is examined; for any other data the effects are left as they
    ''' arrive.
    ''' </summary>
    Private Sub DragOver(dropInfo As IDropInfo) Implements IDropTarget.DragOver
        If TypeOf dropInfo.Data Is ViewServiceObject Then
            Dim elem As ViewServiceObject = dropInfo.Data
            If Me.AcceptDefinitions = elem.Definition.ID Then
                dropInfo.DropTargetAdorner = DropTargetAdorners.Highlight
                dropInfo.Effects = DragDropEffects.Copy
            Else
                ' A definition that does not match shows the no-drop effect.
                dropInfo.Effects = DragDropEffects.None
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only the display name is copied; the dropped object itself is not stored.
    ''' </summary>
    Private Sub Drop(dropInfo As IDropInfo) Implements IDropTarget.Drop
        If TypeOf dropInfo.Data Is ViewServiceObject Then
            Dim elem As ViewServiceObject = dropInfo.Data
            Me.DisplayText = elem.DisplayName.Value
        End If
    End Sub

    ''' <summary>
    ''' Compared against the dragged item's Definition.ID; Nothing by default.
    ''' </summary>
    Public Shared ReadOnly AcceptDefinitionsProperty As DependencyProperty =
        DependencyProperty.Register(
            "AcceptDefinitions", GetType(String), GetType(ObjectDropper), New PropertyMetadata(Nothing))
    Public Property AcceptDefinitions As String
        Get
            Return GetValue(AcceptDefinitionsProperty)
        End Get
        Set(value As String)
            SetValue(AcceptDefinitionsProperty, value)
        End Set
    End Property
End Class
