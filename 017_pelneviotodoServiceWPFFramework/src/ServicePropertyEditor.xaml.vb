' Editor control that passes keyboard focus on: when the control itself receives focus, it moves
' focus to the next element in traversal order. Failures while moving focus are logged as warnings
' and not thrown. Path is a plain settable string.
Imports System.Windows
Imports Xceed.Wpf.Toolkit
Imports pelnevio.todoService.Definition
Public Class ServicePropertyEditor

    Private Shared ReadOnly log As New pelnevio.Common.Logging.LogService(NLog.LogManager.GetCurrentClassLogger)

    Public Property Path As String

    Private Sub ValidateDateTime(sender As Object, e As System.Windows.Input.TextCompositionEventArgs)


    End Sub

    Private Sub EditorGotFocus(sender As Object, e As RoutedEventArgs)
        Try
            ' GotFocus bubbles up from child elements, so only focus that lands on the editor
            ' itself is forwarded; focus on a child is left where it is.
            If e.OriginalSource Is Nothing OrElse e.OriginalSource IsNot Me Then Exit Sub
            Me.MoveFocus(New System.Windows.Input.TraversalRequest(System.Windows.Input.FocusNavigationDirection.Next))
        Catch ex As Exception
            log.Warn(ex, "While Movin Focus")
        End Try
    End Sub

End Class
