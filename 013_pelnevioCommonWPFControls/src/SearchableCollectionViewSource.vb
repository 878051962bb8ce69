' A CollectionViewSource that handles an AutoFireTextBox. Each fire filters the view to items
' whose ToString contains the text, ignoring case. Return fires at once, and Escape clears the
' text and fires.
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Input
Imports pelnevio.Common

Public Class SearchableCollectionViewSource : Inherits CollectionViewSource : Implements IAutoFireTextBoxHandler
    Private Shared ReadOnly log As Logging.LogService = New Logging.LogService(NLog.LogManager.GetCurrentClassLogger)

    Private Function FilterBySearchText(obj As Object) As Boolean
        ' An empty or Nothing search shows everything, since VB treats Nothing as equal to "".
        ' Example: "Ab" matches "Cabin".
        If CurrentSearchText = "" Then Return True

        If obj Is Nothing Then Return False

        Return obj.ToString().ToLower().Contains(CurrentSearchText.ToLower())
    End Function

    Public Property CurrentSearchText As String

    Public Sub TextBoxAutoFired(sender As Object, e As TextBoxAutoFiredEventArgs) Implements IAutoFireTextBoxHandler.TextBoxAutoFired
        ' Skips the setup fire, so attaching does not filter the view.
        If e.Init Then Return

        CurrentSearchText = e.TextBox.Text
        If Not Me.View Is Nothing Then
            View.Filter = AddressOf Me.FilterBySearchText
            View.Refresh()
        End If
    End Sub

    Public Sub TextBoxSpecialKeyStroke(sender As Object, e As AutoFireSpecialKeyEventArgs) Implements IAutoFireTextBoxHandler.TextBoxSpecialKeyStroke
        Select Case e.Key
            Case Key.Return
                e.FireNow = True
            Case Key.Escape
                e.NewText = ""
                e.FireNow = True
        End Select
    End Sub
End Class
