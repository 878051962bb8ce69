Namespace Expressions
''' <summary>
''' Uses MatchTypes.Matches: the value at Path fits the pattern in Value.
''' </summary>
Public Class IsLike
    Inherits MatchPathBase

    Public Sub New()
        MyBase.New(MatchTypes.Matches)
    End Sub

    Protected Overrides Function _Format(formatter As IExpressionFormatter) As String
        Return formatter.Format(Me)
    End Function
End Class
End Namespace
