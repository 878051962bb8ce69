Namespace Expressions
''' <summary>
''' Uses MatchTypes.LessThan. The comparison itself is left to the subject.
''' </summary>
Public Class LessThan
    Inherits MatchPathBase

    Public Sub New()
        MyBase.New(MatchTypes.LessThan)
    End Sub

    Protected Overrides Function _Format(formatter As IExpressionFormatter) As String
        Return formatter.Format(Me)
    End Function
End Class
End Namespace
