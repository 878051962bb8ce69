Imports pelnevio.Common.Utilities.ConfigFileBase
Imports pelnevio.todoService.Common.ViewModel

Namespace ViewModel

''' <summary>
''' Single-instance view model titled "Systemeinstellungen" with icon key "wrench"; the private
''' constructor makes every caller share the instance that the shared field creates eagerly.
''' </summary>
Public Class ViewApplicationSettings
    Inherits GenericViewModelBase

    Private Shared _Instance As New ViewApplicationSettings

    Private Sub New()
        MyBase.New("Systemeinstellungen", "wrench")
    End Sub

    Public Shared ReadOnly Property Instance As ViewApplicationSettings
        Get
            Return _Instance
        End Get
    End Property

End Class

End Namespace
