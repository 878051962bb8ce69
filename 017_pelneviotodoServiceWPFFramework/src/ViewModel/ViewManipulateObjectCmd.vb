' Connects behavior definitions to WPF commands. ViewBehaviorBase wraps a behavior in its nested
' Descriptor, hands it to the base view model and reads it back through FromDescriptor.
' ViewManipulateObjectCommand exposes a ManipulateObjectCommand's icon, label and description.
' When executed, it runs the behavior's script function in the client script engine on the
' parameter cast to TObject. ViewBatchCommand repeats that execution for each item of a target
' collection, optionally only for selected items.
Imports System.Windows.Input
Imports pelnevio.todoService.ViewModel
Imports pelnevio.todoService.Behaviors
Imports pelnevio.todoService.Common

Namespace ViewModel

    Public MustInherit Class ViewBehaviorBase(Of TBehavior As BehaviorBase)
        Inherits pelnevio.Common.WPFControls.ConfirmableViewModelBase

        Protected ReadOnly Property Behavior As TBehavior
            Get
                ' FromDescriptor holds the Descriptor built in New, so this returns the behavior
                ' passed to the constructor.
                Return CType(FromDescriptor, Descriptor).Behavior
            End Get
        End Property

        Public Class Descriptor
            Inherits BehaviorDescriptor(Of ViewBehaviorBase(Of TBehavior), TBehavior)

            Public Sub New(behavior As TBehavior)
                MyBase.New(behavior)
            End Sub

        End Class

        Public Sub New(source As TBehavior)
            MyBase.New(New Descriptor(source))
        End Sub
    End Class

    Public Class ViewManipulateObjectCommand(Of TObject)
        Inherits ViewBehaviorBase(Of ManipulateObjectCommand)
        Implements ICommand, IDescriptiveCommand

        Public ReadOnly Property IconName As String Implements IDescriptiveCommand.IconName
            Get
                Return Behavior.Icon
            End Get
        End Property

        Public ReadOnly Property Label As String Implements IDescriptiveCommand.Label
            Get
                Return Behavior.Label
            End Get
        End Property

        Public ReadOnly Property Description As String Implements IDescriptiveCommand.Description
            Get
                Return Behavior.Description
            End Get
        End Property

        Public Sub New(source As ManipulateObjectCommand)
            MyBase.New(source)
        End Sub


        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

        Public Overridable Sub Execute(parameter As Object) Implements ICommand.Execute
            ' The script run is not awaited, and a parameter that is not a TObject makes the cast
            ' throw.
            WPFServiceLocator.ClientEnvironment.Script.Resource.Engine.RunAsync(Of TObject)(
                CType(parameter, TObject),
                Behavior.ScriptFunction
            )
        End Sub

        Public Overridable Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            ' The command is always enabled, and this class never raises CanExecuteChanged.
            Return True
        End Function

    End Class

    Public Class ViewBatchCommand(Of TObject As pelnevio.todoService.Common.ViewModel.ViewModelBase)
        Inherits ViewManipulateObjectCommand(Of TObject)

        Private _Target As IEnumerable(Of TObject)
        Private _SelectedOnly As Boolean

        Public Sub New(source As ManipulateObjectCommand, target As IEnumerable(Of TObject), selectedOnly As Boolean)
            MyBase.New(source)
            _Target = target
            _SelectedOnly = selectedOnly
        End Sub

        Public Overrides Sub Execute(parameter As Object)
            ' With selectedOnly False every item is run; otherwise only items whose IsSelected is
            ' True. Scripts are started one after another without waiting for each to finish.
            For Each item In _Target
                If Not _SelectedOnly OrElse item.IsSelected Then
                    If MyBase.CanExecute(item) Then
                        MyBase.Execute(item)
                    End If
                End If

            Next
        End Sub

    End Class

End Namespace
