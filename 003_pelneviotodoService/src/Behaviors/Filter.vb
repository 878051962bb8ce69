' Behavior holding a RootExpression as its Where condition; Watcher builds on it.
Imports pelnevio.todoService.Syrenia.Expressions
Namespace Behaviors
    Public Class Filter
        Inherits BehaviorBase

        Public Property Where As RootExpression
    End Class
End Namespace
