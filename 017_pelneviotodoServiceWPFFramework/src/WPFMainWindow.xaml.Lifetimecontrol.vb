Imports pelnevio.Common.Utilities.InteractionChoices
Imports System.Text
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.WPFFramework.ViewModel

Partial Public Class WPFMainWindow

    ''' <summary>
    ''' displays a corresponding errormessage if an unhandled exception occured
    ''' </summary>
    Public Async Function RelayErrorMessage(ex As Exception, canResume As Boolean) As Task(Of Boolean)
        ' If showing the message fails, the error is logged and False is returned without closing
        ' the window.
        Try
            Dim msg As New StringBuilder("Eine unbehandelte Ausnahme ist aufgetreten. Die Ausnahme wurde protokolliert.")
            If canResume Then
                msg.Append(" Möchten Sie fortfahren?")
            Else
                msg.Append(" todo.service wird aus Sicherheitsgründen beendet.")
            End If
            With msg
                .AppendLine()
                .AppendLine(ex.ToString)
            End With
            Dim choice As InteractionChoice
            If canResume Then
                choice = Await WPFServiceLocator.MainViewModel.WaitForInteraction(MessageboxInteractor.YesNo("Unbehandelte Ausnahme", "alert", msg.ToString))
            Else
                choice = Await WPFServiceLocator.MainViewModel.WaitForInteraction(MessageboxInteractor.OkOnly("Unbehandelte Ausnahme", "alert", msg.ToString))
            End If
            ' Only a resumable error answered with Yes keeps the app running. Every other path
            ' shuts down.
            If canResume AndAlso choice.ID = InteractionChoice.Yes.ID Then
                Return True
            End If

            Try
                ' eigentlich sollte das ja ohne diesen await/dont'care-mist funktionieren. Vor .Net 4.5 gings nämlich selber wohl gleich aus. Aber die CommitShutdown sollte nicht ewig dauern.
                ' warum blockiert Application.Current.Shutdown nicht den UI-Thread und warum kann es hier sein, dass ohne den anderen Thraed zu fragen einfach beendet wird?! :-
                Await CommitShutdown()
            Catch ex2 As Exception
                log.Warn(ex2, "error while preparing shutdown", Nothing)
            Finally
                ' This runs in Finally, so the window closes even if the checklist throws. The
                ' flag lets the Closing handler pass instead of asking again.
                _CommitClose = True
                Close()
            End Try

            Return False
        Catch ex2 As Exception
            log.Error(ex2, "Error while Displaying Error Message", Nothing)
        End Try
        Return False
    End Function

    Private Async Function CommitShutdown() As Task(Of Integer)
        ' The checklist view replaces the app content, so shutdown progress shows in the main
        ' window.
        Dim progressdisplay As New ViewShutdownHandler(ShutdownProgressBar.Items)
        WPFServiceLocator.MainViewModel.SetAppContent(progressdisplay)
        Return Await progressdisplay.PrepareShutdownAsync()
    End Function

    Private Async Sub AskForShutdown()
        ' Any answer other than Yes leaves the window open, because the Closing event was already
        ' cancelled.
        If (Await WPFServiceLocator.MainViewModel.WaitForInteraction(MessageboxInteractor.YesNo("Beenden", "exit-to-app", "Möchten Sie todo beenden?"))).ID = InteractionChoice.Yes.ID Then
            Try
                ' eigentlich sollte das ja ohne diesen await/dont'care-mist funktionieren. Vor .Net 4.5 gings nämlich selber wohl gleich aus. Aber die CommitShutdown sollte nicht ewig dauern.
                ' warum blockiert Application.Current.Shutdown nicht den UI-Thread und warum kann es hier sein, dass ohne den anderen Thraed zu fragen einfach beendet wird?! :-
                Await CommitShutdown()
            Catch ex2 As Exception
                log.Warn(ex2, "error while preparing shutdown", Nothing)
            End Try
            ' This is set outside the Try, so a failed checklist still ends the application.
            _CommitClose = True
            Close()
        End If
    End Sub

End Class
