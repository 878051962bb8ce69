Imports System.Windows.Input
Imports GalaSoft.MvvmLight.Command
Imports pelnevio.todoService.Common

Public MustInherit Class WPFCustomCommandBase
    Inherits CommandDescriptionBase

    Private _Command As ICommand

    Public ReadOnly Property Command As ICommand
        Get
            ' The command is built on first access and then reused, so every binding shares one
            ' instance. Subclasses can override _GetCommand to supply a different ICommand.
            If _Command Is Nothing Then _Command = _GetCommand()
            Return _Command
        End Get
    End Property
    Protected Overridable Function _GetCommand() As ICommand
        Return New GalaSoft.MvvmLight.CommandWpf.RelayCommand(AddressOf ExecuteAction, AddressOf CanExecute)
    End Function

    Protected Function CanExecute() As Boolean
        Return TodoServiceLocator.Accessible(Me) AndAlso _CanExecute()
    End Function

    Protected Overridable Function _CanExecute() As Boolean
        Return True
    End Function

    Protected MustOverride Sub ExecuteAction()
End Class
