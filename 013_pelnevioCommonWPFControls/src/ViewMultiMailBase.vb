' Subclass of ViewModelBase that answers confirmation requests with a modal Yes/No message box and
' passes Confirmed or Denied to the callback.
Imports pelnevio.todoService.Common.ViewModel
Imports System.Windows.Controls
Imports pelnevio.todoService.ViewModel
Imports System.Windows
Imports pelnevio.todoService.Common

Public Class ViewMultiMailBase
	Inherits ViewModelBase

	Public Overrides Sub _GetConfirmation(ByVal subject As Object, callback As IConfirmer.ConfirmationCallback)
        ' Blocks until answered; a Nothing subject throws before the callback runs.
        Dim res = MsgBox(subject.ToString(), MsgBoxStyle.YesNo, "Bitte bestätigen")
        If res = MsgBoxResult.Yes Then callback.Invoke(IConfirmer.Confirmations.Confirmed) Else callback.Invoke(IConfirmer.Confirmations.Denied)
	End Sub

	Public Sub New()
		MyBase.New(Nothing)
	End Sub
End Class
