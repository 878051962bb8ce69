' Evaluates a condition expression against one view object by passing owner and expression
' unchanged to RuntimeEvaluatorBase, which does all the work.
Imports pelnevio.todoService.Common
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Common.ViewModel

Namespace ViewModel
    Public Class ConditionEvaluator
        Inherits RuntimeEvaluatorBase

        Public Sub New(ByVal owner As ViewServiceObjectBase, ByVal expression As String)
            MyBase.New(owner, expression)
        End Sub

    End Class
End Namespace
