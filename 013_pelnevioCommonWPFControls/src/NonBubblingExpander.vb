' Expander that stops its Expanded and Collapsed routed events from bubbling further by marking
' them handled. It calls the overridable _OnExpanded and _OnCollapsed hooks only when the event
' started at this expander itself, not at a nested one.
Imports System.Windows

Public Class NonBubblingExpander
    Inherits Controls.Expander

    Protected Overridable Sub _OnCollapsed(sender As Object, e As RoutedEventArgs)

    End Sub

    Protected Overridable Sub _OnExpanded(sender As Object, e As RoutedEventArgs)

    End Sub

    Private Sub NonBubblingExpander_Collapsed(sender As Object, e As RoutedEventArgs) Handles Me.Collapsed
        If e.OriginalSource Is e.Source Then
            _OnCollapsed(sender, e)
        End If

        e.Handled = True
    End Sub

    Private Sub NonBubblingExpander_Expanded(sender As Object, e As RoutedEventArgs) Handles Me.Expanded
        If e.OriginalSource Is e.Source Then
            _OnExpanded(sender, e)
        End If

        e.Handled = True
    End Sub


End Class
