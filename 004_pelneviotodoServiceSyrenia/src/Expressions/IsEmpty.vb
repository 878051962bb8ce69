Namespace Expressions
''' <summary>
''' Matches when the subject reports the value at Path as empty. Value is not used.
''' </summary>
Public Class IsEmpty
    Inherits MatchPathBase

    Public Sub New()
        MyBase.New(MatchTypes.IsEmpty)
    End Sub

    Protected Overrides Function _Match(subject As IBoolMatchable) As Task(Of Boolean)
        Return subject.IsEmptyAsync(Path)
    End Function

    Protected Overrides Function _Format(formatter As IExpressionFormatter) As String
        Return formatter.Format(Me)
    End Function
End Class
End Namespace
