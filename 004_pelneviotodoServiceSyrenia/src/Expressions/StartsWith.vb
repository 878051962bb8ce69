' Path node that passes MatchTypes.StartsWith to the subject and formats through the formatter's
' StartsWith overload.
Imports System.Xml.Serialization

Namespace Expressions
Public Class StartsWith
    Inherits MatchPathBase

    Public Sub New()
        MyBase.New(MatchTypes.StartsWith)
    End Sub

    Protected Overrides Function _Format(formatter As IExpressionFormatter) As String
        Return formatter.Format(Me)
    End Function
End Class
End Namespace
