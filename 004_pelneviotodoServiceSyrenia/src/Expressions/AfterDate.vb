Namespace Expressions
''' <summary>
''' Uses MatchTypes.AfterDate: the value at Path is on or after Value.
''' </summary>
Public Class AfterDate
    Inherits MatchPathBase

    Public Sub New()
        MyBase.New(MatchTypes.AfterDate)
    End Sub

    Protected Overrides Function _Format(formatter As IExpressionFormatter) As String
        Return formatter.Format(Me)
    End Function
End Class
End Namespace
