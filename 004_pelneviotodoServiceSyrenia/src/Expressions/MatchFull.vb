' Equality node, serialized as Equals, that sends its path and value to the subject with
' MatchTypes.Equals.
Imports System.Xml.Serialization

Namespace Expressions
<XmlRoot("Equals")>
Public Class MatchFull
    Inherits MatchPathBase

    Public Sub New()
        MyBase.new(MatchTypes.Equals)
    End Sub

    Protected Overrides Function _Format(formatter As IExpressionFormatter) As String
        Return formatter.Format(Me)
    End Function
End Class
End Namespace
