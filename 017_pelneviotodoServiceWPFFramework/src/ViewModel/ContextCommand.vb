' Subclasses supply the ICommand that the shared Command property exposes. The immediate variant
' takes a label, icon name and command at construction, and can wrap a plain Action in an MVVM
' Light RelayCommand first.
Imports pelnevio.todoService.Definition
Imports pelnevio.todoService.PropertyDefinitions
Imports pelnevio.Controls

Imports ICommand = System.Windows.Input.ICommand

Namespace ViewModel
   Public MustInherit Class ContextCommandBase
      Inherits CommandBase

      Protected MustOverride Function _GetCommand() As ICommand

      ''' <summary>
      ''' Each read calls the override again and caches nothing here, so a subclass decides whether
      ''' the same command comes back every time.
      ''' </summary>
      Public ReadOnly Property Command As ICommand
         Get
            Return _GetCommand()
         End Get
      End Property

   End Class

   Public Class ContextCommandScript
      Inherits ContextCommandBase

      Protected Overrides Function _GetCommand() As ICommand
         Throw New NotImplementedException
      End Function

   End Class

   Public Class ContextCommandImmediate
      Inherits ContextCommandBase

      ''' <summary>
      ''' Stays Nothing when the parameterless constructor is used, so Command then returns Nothing.
      ''' </summary>
      Private _Command As ICommand

      Public Sub New()
         MyBase.New()
      End Sub

      Public Sub New(header As String, iconName As String, commandAction As Action)
         Me.New(header, iconName, New GalaSoft.MvvmLight.CommandWpf.RelayCommand(commandAction))
      End Sub

      Public Sub New(header As String, iconName As String, command As ICommand)
         MyBase.New()
         Me.Label = header
         Me.IconName = iconName
         _Command = command
      End Sub

      Protected Overrides Function _GetCommand() As ICommand
         Return _Command
      End Function
   End Class

End Namespace
