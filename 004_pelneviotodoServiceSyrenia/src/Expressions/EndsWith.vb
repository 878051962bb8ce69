Namespace Expressions
''' <summary>
''' Uses MatchTypes.EndsWith. The comparison itself is left to the subject.
''' </summary>
Public Class EndsWith
    Inherits MatchPathBase

    Public Sub New()
        MyBase.New(MatchTypes.EndsWith)
    End Sub

    Protected Overrides Function _Format(formatter As IExpressionFormatter) As String
        Return formatter.Format(Me)
    End Function
End Class
End Namespace
