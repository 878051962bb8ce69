Namespace Expressions
''' <summary>
''' Matches when the subject reports the value at Path as owned by the current owner. Value is not used.
''' </summary>
Public Class IsOwned
    Inherits MatchPathBase

    Public Sub New()
        MyBase.New(MatchTypes.IsOwned)
    End Sub

    Protected Overrides Function _Match(subject As IBoolMatchable) As Task(Of Boolean)
        Return subject.IsOwnedAsync(Path)
    End Function

    Protected Overrides Function _Format(formatter As IExpressionFormatter) As String
        Return formatter.Format(Me)
    End Function
End Class
End Namespace
