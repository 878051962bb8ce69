' Library of service objects: each source object becomes one ViewServiceObject, matched by
' document ID, whose column values come from back-reference queries or property paths. Saving goes
' through a shared set of IDs so each object saves at most once per pass.
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Behaviors
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.ServiceModel
Imports pelnevio.todoService.ViewModel

Namespace ViewModel
Public MustInherit Class ViewServiceObjectLibraryBase
    Inherits ViewCustomerLibraryBase(Of ViewServiceObject)
    ''' <summary>
    ''' Back references are queried by FullPath and plain fields by Path; any other field type
    ''' yields Nothing.
    ''' </summary>
    Protected Overrides Function GetValueFromViewModel(item As ViewServiceObject, field As FieldDefinitions.FieldDescriptionBase) As Common.ObservableValueBase
        Dim value As ObservableValueBase = Nothing
        If TypeOf field Is FieldDefinitions.BackReferenceDescription Then
            value = item.BackRefQuery(DirectCast(field, FieldDefinitions.BackReferenceDescription).FullPath)
        ElseIf TypeOf field Is FieldDefinitions.FieldDescription Then
            value = item.PropertyValue(DirectCast(field, FieldDefinitions.FieldDescription).Path)
        End If
        Return value
    End Function

    Protected Overrides Sub _SaveNow(o As ViewServiceObject, avoid As HashSet(Of String))
        ' The ID is recorded before Save runs, so any later visit in the same pass, including one
        ' triggered by this save, skips the object.
        If avoid.Contains(o.ID) = False Then
            avoid.Add(o.ID)
            o.Save()
        End If
    End Sub

    Protected Overrides Function _IsDirty(o As ViewServiceObject) As Boolean
        Return o.IsDirty
    End Function


    Public Sub New(desc As ViewModelDescriptorBase)
        MyBase.New(desc)
    End Sub
    Protected Overrides Async Function _MakeCustomerViewsAsync(source As ServiceObject) As Task(Of IEnumerable(Of ViewServiceObject))
        Dim data = Await (Common.TodoServiceLocator.ViewModelFactory.CreateNewAsync(Of ViewServiceObject)(source))
        Await data.DisplayName.LoadAsync
        Return {data}
    End Function

    Protected Overrides Function _MatchView(id As DatabaseObjectIdentity, view As ViewServiceObject) As Boolean
        Return view.ID = id.DocumentID
    End Function

End Class
End Namespace
