' Node that matches when the subject reports it was made by the current user. It uses no path or
' value, and its task is already complete.
Imports System.Xml.Serialization

Namespace Expressions
Public Class IsCreatedByThisUser
    Inherits MatchBase

    Protected Overrides Function _Match(subject As IBoolMatchable) As Task(Of Boolean)
        Return Task.FromResult(subject.MadeByCurrentUser)
    End Function

    Protected Overrides Function _Format(formatter As IExpressionFormatter) As String
        Return formatter.Format(Me)
    End Function
End Class
End Namespace
