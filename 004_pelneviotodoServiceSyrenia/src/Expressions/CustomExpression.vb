' Root expression that always matches and renders as the full query text passed to its
' constructor.
Namespace Expressions
Public Class CustomExpression

    Inherits RootExpression

    Private _FullQuery As String

    Public Sub New(fullQuery As String)
        _FullQuery = fullQuery
        Expression = New MatchAlways()
    End Sub

    Public Overrides Function ToString() As String
        Return _FullQuery
    End Function
End Class
End Namespace
