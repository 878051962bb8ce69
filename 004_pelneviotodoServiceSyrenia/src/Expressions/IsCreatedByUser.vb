' Node that matches when the subject was made by the user whose ID is this node's Value, returning
' an already-completed task.
Imports System.Runtime.CompilerServices
Imports System.Xml.Serialization

Namespace Expressions
Public Class IsCreatedByUser
    Inherits MatchBase

    Protected Overrides Function _Match(subject As IBoolMatchable) As Task(Of Boolean)
        Return Task.FromResult(subject.MadeByUser(Value))
    End Function

    Protected Overrides Function _Format(formatter As IExpressionFormatter) As String
        Return formatter.Format(Me)
    End Function
End Class
End Namespace
