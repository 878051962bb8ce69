Namespace Expressions
''' <summary>
''' Uses MatchTypes.Age: the value at Path is at least as new as Value.
''' </summary>
Public Class NewerThan
    Inherits MatchPathBase

    Public Sub New()
        MyBase.New(MatchTypes.Age)
    End Sub

    Protected Overrides Function _Format(formatter As IExpressionFormatter) As String
        Return formatter.Format(Me)
    End Function
End Class
End Namespace
