' Creates a new record for the definition whose ID is held in the Definition attribute and opens
' it in create mode. The definition is looked up in the model provider and filled with default
' values. The record is then stored through the customer objects provider, wrapped in a view model
' by the factory and shown.
Imports pelnevio.todoService.Common

<Xml.Serialization.XmlRoot("Command"), Xml.Serialization.XmlType("NewObject")>
Public Class NewObjectCommand
    Inherits WPFCommandBase

    Private Shared ReadOnly log As New pelnevio.Common.Logging.LogService(NLog.LogManager.GetCurrentClassLogger)

    <Xml.Serialization.XmlAttribute>
    Public Property Definition As String


    Protected Overrides Async Function _ExecuteAsync(parameter As Object) As Task
        WPFServiceLocator.CloseAllPopups()

        ' The lookup result must be a DefinitionObject or the cast throws. A Nothing result passes
        ' both casts and fails at DataScaffoldAsync.
        Dim d = CType(CType(pelnevio.todoService.Common.TodoServiceLocator.ModelProvider.Definition, pelnevio.todoService.Definition.DefinitionWithItems).GetDefinitionByID(Definition), pelnevio.todoService.Definition.DefinitionObject)
        Dim values = Await d.DataScaffoldAsync(WPFServiceLocator.DefaultValueProvider)
        Dim po = WPFServiceLocator.CustomerObjects
        Dim m = Await po.CreateNewAsync(d.ID, values)
        Dim v = Await TodoServiceLocator.ViewModelFactory.CreateNewAsync(m)
        ' The mode is set before CallIntoView so the record opens in create mode.
        v.DisplayMode = pelnevio.todoService.Common.Enumerations.DisplayModes.Create

        WPFServiceLocator.CallIntoView(v)
    End Function

End Class
