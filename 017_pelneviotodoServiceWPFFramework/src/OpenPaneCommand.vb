' Opens a pane for the configured view model descriptor. The descriptor is resolved through its
' behavior, gets the command's own label when it has none, and is turned into a view model and
' shown. Without a descriptor, nothing happens.
Imports pelnevio.todoService.Common

<Xml.Serialization.XmlRoot("Command"), Xml.Serialization.XmlType("OpenPane")>
Public Class OpenPaneCommand
    Inherits WPFCommandBase


    Public Property ViewModel As pelnevio.todoService.ViewModel.ViewModelDescriptorBase


    Protected Overrides Async Function _ExecuteAsync(parameter As Object) As Task
        If ViewModel IsNot Nothing Then
            Dim d As pelnevio.todoService.ViewModel.ViewModelDescriptorBase = CType(CType(ViewModel, pelnevio.todoService.Behaviors.BehaviorBase).AutoResolve, pelnevio.todoService.ViewModel.ViewModelDescriptorBase)
            ' VB's = treats Nothing as equal to "", so a missing label is replaced too.
            If d.Label = "" Then d.Label = Label

            Dim v = Await TodoServiceLocator.ViewModelFactory.CreateNewAsync(d)
            WPFServiceLocator.CallIntoView(v)
        End If
    End Function

End Class
