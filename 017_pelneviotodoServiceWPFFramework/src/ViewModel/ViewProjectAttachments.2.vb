' Attachment view model for one project, using the bare project ID as collection ID against the
' customer database.
Imports pelnevio.todoService.Common

Namespace ViewModel
Public Class ViewProjectAttachments
    Inherits ViewDocumentAttachments


    Public Sub New(projectID As String)
        MyBase.New(projectID, TodoServiceLocator.CustomerDB, WPFServiceLocator.ServiceObjectAttachments, Nothing)
        _ProjectID = projectID
    End Sub


End Class
End Namespace
