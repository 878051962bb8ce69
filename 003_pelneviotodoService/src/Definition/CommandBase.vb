' Extends a labeled behavior with a single Action string and adds no logic of its own.
Imports pelnevio.todoService.Behaviors
Imports pelnevio.todoService.Enumerations
Imports pelnevio.todoService.Syrenia

Namespace Definition
Public Class CommandBase
    Inherits LabeledBehaviorBase
    Public Property Action As String

End Class
End Namespace
