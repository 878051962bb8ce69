' Accepts files dragged onto the attachments view and passes their paths to the view model.
' DragOver shows a copy cursor only when the dragged data carries the file-drop format. Drop
' checks that format again, then reads the path array and gives it to the DataContext, which must
' be a ViewAttachmentsBase. Errors in either step are logged as warnings and are not rethrown.
Imports GongSolutions.Wpf.DragDrop
Imports System.Windows
Imports pelnevio.todoService.WPFFramework.ViewModel
Imports pelnevio.Common.Logging

Public Class AttachmentsView
    Implements IDropTarget

    Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger)

    Private Sub IDropTarget_DragOver(dropInfo As IDropInfo) Implements IDropTarget.DragOver
        Try

            ' Any payload that is not an IDataObject becomes Nothing here and falls into the None
            ' branch.
            Dim x As IDataObject = TryCast(dropInfo.Data, IDataObject)

            If x IsNot Nothing AndAlso x.GetDataPresent(DataFormats.FileDrop) Then

                dropInfo.Effects = DragDropEffects.Copy

            Else

                dropInfo.Effects = DragDropEffects.None
            End If

        Catch ex As Exception

            log.Warn(ex, "While Dropping on Attachmentsbutton")
            dropInfo.Effects = DragDropEffects.None

        End Try


    End Sub

    Private Sub IDropTarget_Drop(dropInfo As IDropInfo) Implements IDropTarget.Drop

        Try
            Dim x As IDataObject = TryCast(dropInfo.Data, IDataObject)

            If x IsNot Nothing AndAlso x.GetDataPresent(DataFormats.FileDrop) Then

                Dim paths As String() = x.GetData(DataFormats.FileDrop)

                ' If DataContext is not a ViewAttachmentsBase, this cast throws. The catch only
                ' logs it, so the files are not attached.
                CType(Me.DataContext, ViewAttachmentsBase).AttachMultiple(paths)

            End If
        Catch ex As Exception
            log.Warn(ex, "While Dropping on Attachmentsbutton")

        End Try


    End Sub
End Class
