' Shows the attachments stored for one project by binding the inherited attachment list to the
' shared customer database and attachment service, using the project ID itself as the collection
' ID and keeping that ID in _ProjectID.
Imports System.Windows
Imports GalaSoft.MvvmLight.CommandWpf
Imports pelnevio.Common.DBAccess
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.todoService.DBAccess
Imports pelnevio.todoService.ViewModel
Imports Newtonsoft.Json
Imports OpenXmlPowerTools
Imports Scriban
Imports Scriban.Parsing

Namespace ViewModel

    Public Class ViewProjectAttachments : Inherits ViewDocumentAttachments

        Public Sub New(projectID As String)
            MyBase.New(projectID, TodoServiceLocator.CustomerDB, WPFServiceLocator.ServiceObjectAttachments)
            _ProjectID = projectID
        End Sub


    End Class


End Namespace
