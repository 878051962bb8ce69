Namespace Expressions
''' <summary>
''' Uses MatchTypes.BeforeDate: the value at Path is on or before Value.
''' </summary>
Public Class BeforeDate
    Inherits MatchPathBase

    Public Sub New()
        MyBase.New(MatchTypes.BeforeDate)
    End Sub

    Protected Overrides Function _Format(formatter As IExpressionFormatter) As String
        Return formatter.Format(Me)
    End Function
End Class
End Namespace
