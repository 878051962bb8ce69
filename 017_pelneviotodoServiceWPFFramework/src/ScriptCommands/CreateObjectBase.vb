' Turns a user command into new service objects and opens each one in a create-mode view.
' CreateObjectBase builds the objects: for a script command it reads a JSON array from the
' parameter, otherwise it makes one object from the command's parameter alone. CreateNewObject
' takes that list, asks the view-model factory for a view per object and hands each view to the
' view locator.
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Common.Enumerations
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.todoService.ServiceModel
Imports pelnevio.todoService.WPFFramework.ViewModel
Imports Newtonsoft.Json.Linq

Namespace ScriptCommands
    Public Class CreateNewObject : Inherits CreateObjectBase
        Public Sub New(provider As ScriptingService,
                        userCommand As UserCommandPath)
            MyBase.New(provider, userCommand)
        End Sub

        Public Overrides Async Function _ExecuteAsync(parameter As Object) As Task
            For Each so In Await _GetObjectsFromScript(parameter)
                Dim windowHandle = Await TodoServiceLocator.ViewModelFactory.CreateNewAsync(so)
                Dim view = CType(windowHandle, ViewServiceObject)
                ' Display mode is set before CallIntoView so the view opens in create mode.
                view.DisplayMode = DisplayModes.Create
                WPFServiceLocator.CallIntoView(view)
            Next
        End Function
    End Class
    Public MustInherit Class CreateObjectBase : Inherits ScriptingService.ScriptCommandBase
        Public Sub New(provider As ScriptingService,
                        userCommand As UserCommandPath)
            MyBase.New(provider, userCommand)
        End Sub

        Protected Async Function _GetObjectsFromScript(parameter As Object) As Task(Of IEnumerable(Of ServiceObject))
            Dim _return As New List(Of ServiceObject)
            If _UserCommand.IsScript Then
                Dim values = JArray.FromObject(parameter)
                For Each cmd In values
                    ' A non-empty Parameter on the command overrides each entry's DefinitionID;
                    ' the entry's _DAT object is passed along as the object's initial data.
                    Dim so = Await WPFServiceLocator.CustomerObjects.CreateNewAsync(If(_UserCommand.Parameter = "",
                                                                                    cmd.Value(Of String)("DefinitionID"),
                                                                                    _UserCommand.Parameter),
                                                                               cmd.Value(Of JObject)("_DAT"))
                    ' A script entry that yields Nothing is dropped, so the list can be shorter
                    ' than the array.
                    If so IsNot Nothing Then _return.Add(so)
                Next
            Else
                _return.Add(Await WPFServiceLocator.CustomerObjects.CreateNewAsync(_UserCommand.Parameter, Nothing))
            End If
            Return _return
        End Function
    End Class
End Namespace
