' Shows the attachments of one project, using the project ID itself as the attachment collection
' ID in the customer database and keeping that ID for later use.
Imports pelnevio.Common
Imports pelnevio.Common.DBAccess
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.todoService.ViewModel

Namespace ViewModel
    Public Class ViewProjectAttachments
        Inherits ViewDocumentAttachments
        Sub New(projectID As String)
            MyBase.New(projectID, pelnevio.todoService.Common.TodoServiceLocator.CustomerDB, WPFServiceLocator.ServiceObjectAttachments, Nothing)
            _ProjectID = projectID
        End Sub
    End Class
End Namespace
