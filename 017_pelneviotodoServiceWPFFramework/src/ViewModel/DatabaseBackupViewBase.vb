' Holds the progress state shared by the backup and restore views over a BackupInfoFile. The count
' and busy fields are protected so subclasses can update them directly, but those subclasses then
' raise the change notifications themselves. CurrentStep notifies on its own.
Imports pelnevio.Common.WPFControls
Imports pelnevio.todoService.ViewModel
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.Common.ViewModel

Namespace ViewModel
Public Class DatabaseBackupViewBase
    Inherits ConfirmableViewModelBase(Of BackupInfoFile)

    Protected _FileCount As Integer = 0
    Protected _CurrentCount As Integer = 0
    Protected _IsBusy As Boolean

    ''' <summary>
    ''' Progress shows as indeterminate while FileCount is 0. It is derived only from FileCount, so
    ''' "IsIndeterminate" has to be raised whenever the count changes.
    ''' </summary>
    Public ReadOnly Property IsIndeterminate As Boolean
        Get
            Return FileCount = 0
        End Get
    End Property

    Public ReadOnly Property FileCount() As Integer
        Get
            Return _FileCount
        End Get
    End Property

    Public ReadOnly Property CurrentCount() As Integer
        Get
            Return _CurrentCount
        End Get
    End Property


    Private _CurrentStep As String
    Public Property CurrentStep() As String
        Get
            Return _CurrentStep
        End Get
        Set(value As String)
            _CurrentStep = value
            RaisePropertyChanged("CurrentStep")
        End Set
    End Property

    Public Sub New(modelObject As BackupInfoFile, displayContext As WorkspaceContext, Optional desc As ViewModelDescriptorBase = Nothing)
        MyBase.New(modelObject, displayContext, desc)
    End Sub

End Class
End Namespace
