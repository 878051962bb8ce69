' Adds to a view-model descriptor a reference to the behavior it was built from, supplied once
' through the protected constructor.
Imports pelnevio.todoservice.Behaviors

Namespace ViewModel
Public MustInherit Class BehaviorDescriptor(Of TViewModel, TBehavior As BehaviorBase)
    Inherits ViewModelDescriptorBase(Of TViewModel)

    Public Behavior As TBehavior

    Protected Sub New(behavior As TBehavior)
        Me.Behavior = behavior
    End Sub

End Class
End Namespace
