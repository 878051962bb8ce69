' Path match node whose constructor sets ContainsAll as its match type and whose formatting calls
' the formatter's ContainsAll overload.
Imports System.Xml.Serialization

Namespace Expressions
<XmlRoot("ContainsAll")>
Public Class ContainsAll
    Inherits MatchPathBase

    Public Sub New()
        MyBase.New(MatchTypes.ContainsAll)
    End Sub

    Protected Overrides Function _Format(formatter As IExpressionFormatter) As String
        Return formatter.Format(Me)
    End Function
End Class
End Namespace
