Imports pelnevio.todoService.WPFFramework.ViewModel

''' <summary>
''' The backing fields of WPFServiceLocator's attachment views, which the first commit's
''' WPFServiceLocator.vb (Partial) uses but does not declare. _Branch is TodoServiceLocator's.
''' </summary>
Partial Public Class WPFServiceLocator

    Private Shared _GeneralAttachments As ViewProjectAttachments
    Private Shared _TemplateAttachments As ViewProjectTemplates
    Private Shared _GeneralServiceAttachments As ViewDocumentAttachments

End Class
