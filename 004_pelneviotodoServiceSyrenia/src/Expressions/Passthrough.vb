' Path node that passes MatchTypes.Passthrough to the subject and formats through the formatter's
' Passthrough overload.
Imports System.Xml.Serialization

Namespace Expressions
<XmlRoot("Passthrough")>
Public Class Passthrough
    Inherits MatchPathBase

    Public Sub New()
        MyBase.New(MatchTypes.Passthrough)
    End Sub

    Protected Overrides Function _Format(formatter As IExpressionFormatter) As String
        Return formatter.Format(Me)
    End Function
End Class
End Namespace
