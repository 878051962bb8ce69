Namespace Expressions
''' <summary>
''' Uses MatchTypes.Contains: the value at Path holds Value.
''' </summary>
Public Class Contains
    Inherits MatchPathBase

    Public Sub New()
        MyBase.New(MatchTypes.Contains)
    End Sub

    Protected Overrides Function _Format(formatter As IExpressionFormatter) As String
        Return formatter.Format(Me)
    End Function
End Class
End Namespace
