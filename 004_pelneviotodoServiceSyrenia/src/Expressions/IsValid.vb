Namespace Expressions
''' <summary>
''' Matches when the subject reports the value at Path as valid. Value is not used.
''' </summary>
Public Class IsValid
    Inherits MatchPathBase

    Public Sub New()
        MyBase.New(MatchTypes.IsValid)
    End Sub

    Protected Overrides Function _Match(subject As IBoolMatchable) As Task(Of Boolean)
        Return subject.IsValidAsync(Path)
    End Function

    Protected Overrides Function _Format(formatter As IExpressionFormatter) As String
        Return formatter.Format(Me)
    End Function
End Class
End Namespace
