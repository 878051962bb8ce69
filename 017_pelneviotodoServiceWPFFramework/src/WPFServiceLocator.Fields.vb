Imports pelnevio.todoService.WPFFramework.ViewModel

''' <summary>
''' Members that WPFServiceLocator.vb uses: the backing fields of its attachment views and the storage account of the attachments. _Branch is
''' TodoServiceLocator's.
''' </summary>
Partial Public Class WPFServiceLocator

    Private Shared _GeneralAttachments As ViewProjectAttachments
    Private Shared _TemplateAttachments As ViewProjectTemplates
    Private Shared _GeneralServiceAttachments As ViewDocumentAttachments

    ''' <summary>
    ''' The Azure Blob Storage account that holds the attachments (FrameworkConfig).
    ''' </summary>
    Public Shared ReadOnly Property StorageConnectionString As String
        Get
            Return FrameworkConfig.StorageConnectionString
        End Get
    End Property

End Class
