' Configures the customer variant of the main view model. RegisterServices binds configuration,
' cache, resource and workspace factories in the service locator, and resolving CustomerWorkspace
' later runs LoadWorkspace through the main view model. LoadWorkspace opens the customer database
' session and starts loading the template and general attachment lists, which the two attachment
' overrides hand back. Two relay commands open an importer for a chosen target type and a backup
' view for the customer database.
Imports pelnevio.Common.DefinitionModels
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.todoService.DBAccess
Imports pelnevio.todoService.DBAccess.CustomerDB

Namespace ViewModel

Public Class CustomerViewModel
    Inherits MainViewModelBase

    Private Shared ReadOnly log As New pelnevio.Common.Logging.LogService(NLog.LogManager.GetCurrentClassLogger())

    Public Overrides Sub RegisterServices()
        WPFServiceLocator.Register(Of ServiceDB.Config)(Function() New WPFServiceLocator.SystemDBConfiguration)

        WPFServiceLocator.Register(Of CustomerDB.Config)(Function() New WPFServiceLocator.CustomerDBConfiguration)
        WPFServiceLocator.Register(Of pelnevio.todoService.Common.ServiceObjectCache)()

        WPFServiceLocator.Register(Of IResourceProvider, ServiceResourceProvider)()
        WPFServiceLocator.Register(Of DataModelProvider)

        WPFServiceLocator.Register(Of WorkspaceContext)(Function() New WorkspaceContext(False) With {.WorkspaceMode = WorkspaceModes.Normal})


        ' The workspace factory calls back into the main view model, so resolving
        ' CustomerWorkspace also starts the database session and the attachment loading done in
        ' LoadWorkspace.
        WPFServiceLocator.Register(Of CustomerWorkspace)(Function() WPFServiceLocator.MainViewModel.LoadWorkspace())

        WPFServiceLocator.Register(Of ViewWorkspaceBase)(Function() New ViewCustomerWorkspace(TodoServiceLocator.GetService(Of CustomerWorkspace), TodoServiceLocator.GetService(Of WorkspaceContext), Nothing))
    End Sub

    Public Overrides Function LoadWorkspace() As pelnevio.todoService.Common.WorkspaceBase
        log.Info("Loading Customer Workspace")

        ' The session is started first, before the attachment lists begin loading and before the
        ' workspace is created.
        TodoServiceLocator.CustomerDB.StartSession(TodoServiceLocator.SessionContext.SessionID)

        '--> viewmodels are instanciated during register, so hydrate lists now
        WPFServiceLocator.TemplateAttachments.AttachmentList.LoadValueAsync()
        ' Neither load is awaited, so the new workspace is returned while both lists may still be
        ' filling.
        WPFServiceLocator.GeneralAttachments.AttachmentList.LoadValueAsync()
        Return New CustomerWorkspace()
    End Function

    Protected Overrides Function _GetWordTemplates() As ViewDocumentAttachments
        Return WPFServiceLocator.TemplateAttachments
    End Function

    Protected Overrides Function _GetGlobalAttachments() As ViewDocumentAttachments
        Return WPFServiceLocator.GeneralAttachments
    End Function

    Public ReadOnly Property ImportCommand As GalaSoft.MvvmLight.CommandWpf.RelayCommand(Of String) = New GalaSoft.MvvmLight.CommandWpf.RelayCommand(Of String)(AddressOf ImportCommandExecute)
    Private Sub ImportCommandExecute(arg As String)

        Try

            ' The same arg becomes TargetType on both the import model and the descriptor. Any
            ' exception while building or showing the importer is logged as a warning and
            ' swallowed.
            WPFServiceLocator.CallIntoView(New ObjectImporter(New ImportModel With
                                                          {.TargetType = arg},
                                                          WorkspaceContext, New ObjectImporter.Descriptor With {.TargetType = arg}))
        Catch ex As Exception
            log.Warn(ex, "Error while opening importer")
        End Try
    End Sub

    Public ReadOnly Property BackupDatabaseCommand As GalaSoft.MvvmLight.CommandWpf.RelayCommand = New GalaSoft.MvvmLight.CommandWpf.RelayCommand(Sub() WPFServiceLocator.CallIntoView(New DatabaseBackupView(TodoServiceLocator.CustomerDB)))


End Class

End Namespace
