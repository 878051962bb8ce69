Imports System.Windows
Imports System.Windows.Controls

Public Class MultiMailerView

	Private Sub ListBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
		Try
			' A cleared selection makes SelectedItem Nothing, and the viewer is then blanked; a
			' failed Navigate is reported to the user.
			Dim attachment = CType(_AttachmentList.SelectedItem, todoService.Common.AzureServices.MailClient.MailTemplate.MailAttachment)
			If attachment Is Nothing Then
				_AttachmentViewer.Navigate("about:blank")
			Else
				_AttachmentViewer.Navigate(attachment.FilePath)
			End If
		Catch ex As Exception
			MessageBox.Show(ex.Message)
		End Try

	End Sub

End Class
