Imports System.Windows.Controls

Public Class MultiMailerView

	Private Sub ListBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
		Try
			' A cleared selection makes SelectedItem Nothing, and the next line then throws; that
			' exception, like a failed Navigate, is swallowed, so the viewer keeps its last page.
			Dim attachment = CType(_AttachmentList.SelectedItem, todoService.Common.AzureServices.MailClient.MailTemplate.MailAttachment)
			_AttachmentViewer.Navigate(attachment.FilePath)
		Catch ex As Exception

		End Try

	End Sub

End Class
