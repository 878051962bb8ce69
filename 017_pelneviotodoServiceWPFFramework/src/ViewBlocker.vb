''' <summary>
''' Busy overlay for saving: Save builds an indeterminate interactor with an upload icon and a fixed
''' German wait message.
''' </summary>
Public Class ViewBlocker
    Inherits WPFInteractorBase

    Public Shared Function Save() As WPFInteractorBase
        Dim inte = MakeGenericWithFlowDocument(Of ViewBlocker)("Speichervorgang läuft", "progress-upload", "Bitte warten Sie einen Augenblick, bis der Speichervorgang abgeschlossen ist")
        inte.ReportsProgress = ProgressReporting.Indeterminate

        Return inte
    End Function
End Class
