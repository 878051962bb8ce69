' Path node that passes MatchTypes.MoreThan to the subject and formats through the formatter's
' MoreThan overload.
Imports System.Runtime.CompilerServices

Namespace Expressions
Public Class MoreThan
    Inherits MatchPathBase

    Public Sub New()
        MyBase.new(MatchTypes.MoreThan)
    End Sub

    Protected Overrides Function _Format(formatter As IExpressionFormatter) As String
        Return formatter.Format(Me)
    End Function
End Class
End Namespace
