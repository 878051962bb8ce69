' Shows and runs the application shutdown sequence as a checklist. The constructor replaces the
' given checklist's items with five steps and starts it. PrepareShutdownAsync then works through
' the steps in order: it saves client, user and project settings, shuts down the local cache,
' marks the final step done and calls ShutdownExecute.
Imports pelnevio.Common.WPFControls
Imports pelnevio.Common.WPFControls.ChecklistProgressbar
Imports pelnevio.todoService.ViewModel


Namespace ViewModel

Public Class ViewShutdownHandler
    Inherits pelnevio.todoService.Common.ViewModel.ViewModelBase

    Private Shared ReadOnly log As New pelnevio.Common.Logging.LogService(NLog.LogManager.GetCurrentClassLogger())

#Region "Import Steps"
    Dim _StepSaveClientSettings As ChecklistItem
    Dim _StepSaveUserSettings As ChecklistItem
    Dim _StepSaveProjectSettings As ChecklistItem
    Dim _StepShutdownCacheSettings As ChecklistItem

    Dim _StepFinalize As ChecklistItem
#End Region

    Public Sub New(ByVal checklist As ChecklistItemCollection)

        MyBase.New(Nothing)

        Me.FocusedContent = True

        ' Clearing first means the checklist shows only the shutdown steps, whatever it held
        ' before.
        checklist.Clear()

        _StepSaveClientSettings = checklist.AddItem("Speichere lokale Einstellungen", "", 1, 1)
        _StepSaveUserSettings = checklist.AddItem("Speichere Benutzereinstellungen", "", 1, 1)
        _StepSaveProjectSettings = checklist.AddItem("Speichere projektweite Einstellungen", "", 1, 1)
        _StepShutdownCacheSettings = checklist.AddItem("Fahre Zwischenspeicher herunter", "", 1, 1)

        _StepFinalize = checklist.AddItem("Schließe todo", "", 1, 1)

        checklist.Run()

    End Sub

    Public Overrides Sub _GetConfirmation(subject As Object, callback As pelnevio.todoService.Common.IConfirmer.ConfirmationCallback)
        Throw New NotImplementedException()
    End Sub

    Friend Async Function PrepareShutdownAsync() As Task(Of Integer)

        _StepSaveClientSettings.Try(AddressOf WPFServiceLocator.SaveClientSettings)

        Dim ex As Exception

        ' Each SaveAsync or ShutdownAsync call is made only after the previous step's await
        ' finishes, so the steps run one after another rather than in parallel.
        ex = Await _StepSaveUserSettings.TryAsync(WPFServiceLocator.UserSettings.SaveAsync())
        ex = Await _StepSaveProjectSettings.TryAsync(WPFServiceLocator.ProjectSettings.SaveAsync())
        ex = Await _StepShutdownCacheSettings.TryAsync(WPFServiceLocator.LocalCache.ShutdownAsync())

        _StepFinalize.Status = ProgressStati.Succeeded

        Await Task.Delay(600)

        WPFServiceLocator.ShutdownExecute()
        Return 0
    End Function

End Class

End Namespace
