Imports pelnevio.todoService.ServiceModel
Imports pelnevio.todoService.WPFFramework.ViewModel

''' <summary>
''' The records matching a where-clause, each shown as a ViewServiceObject in the current
''' workspace's context (ObjectLoadService.GetAllByDefinition).
''' </summary>
Public Class ViewServiceObjectCollection
    Inherits ViewServiceObjectCollectionBase(Of ViewServiceObject)

    Public Sub New(where As String)
        MyBase.New(where)
    End Sub

    Protected Overrides Function MakeViewsFromServiceObject(so As ServiceObject) As IEnumerable(Of ViewServiceObject)
        Return {New ViewServiceObject(so, WPFServiceLocator.ViewWorkspace?.WorkspaceContext, Nothing)}
    End Function

End Class
