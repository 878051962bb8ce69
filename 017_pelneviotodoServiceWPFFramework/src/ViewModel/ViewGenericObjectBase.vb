' Base view model for a database document wrapping a generic data item, offering save, edit and
' delete commands against the customer database. Saving writes the target and copies the stored ID
' and timestamp back; deleting only broadcasts a message for others to handle.
Imports pelnevio.Common
Imports pelnevio.todoService.ViewModel
Imports pelnevio.todoService.Common
Imports pelnevio.Common.Utilities

Namespace ViewModel
    Public Class ViewGenericObjectBase(Of TDataItem As GenericObjectBase, TDBDocument As GenericDBDocumentBase(Of TDataItem))
        Inherits ConfirmableViewModelBase(Of TDBDocument)

        Public Sub New(modelObject As TDBDocument, displayContext As WorkspaceContext, desc As ViewModelDescriptorBase)
            MyBase.New(modelObject, displayContext, desc)
        End Sub

        Public ReadOnly Property SaveCommand As Windows.Input.ICommand = New GalaSoft.MvvmLight.CommandWpf.RelayCommand(AddressOf _SaveThis)

        Dim _EditCommand As Windows.Input.ICommand = New GalaSoft.MvvmLight.CommandWpf.RelayCommand(Sub() WPFServiceLocator.CallIntoView(Me))

        Public ReadOnly Property EditCommand As Windows.Input.ICommand
            Get
                Return _EditCommand
            End Get
        End Property

        Public ReadOnly Property DeleteCommand As Windows.Input.ICommand = New GalaSoft.MvvmLight.CommandWpf.RelayCommand(AddressOf _AskForDelete)

        Private Sub _AskForDelete()
            DBItemMessages.Deleted.Send(Target.CurrentID, {TodoServiceLocator.CustomerDB.ID})
        End Sub

        Private Async Sub _SaveThis()
            Dim saved = Await TodoServiceLocator.CustomerDB.SaveAsync(Target, Json.DocumentStati.Current)
            If saved.Success Then
                ' The result is cast to SaveResult to read the new DatabaseID and Timestamp;
                ' storing them on CurrentID keeps later saves and the delete message pointing at
                ' the stored record. A failed save leaves the ID unchanged.
                Target.CurrentID.DatabaseID = CType(saved, DBAccess.SaveResult).DatabaseID
                Target.CurrentID.Timestamp = CType(saved, DBAccess.SaveResult).Timestamp
            End If

        End Sub

    End Class

End Namespace
