' Path match node whose constructor sets ContainsAny as its match type and whose formatting calls
' the formatter's ContainsAny overload.
Imports System.Xml.Serialization

Namespace Expressions
<XmlRoot("ContainsAny")>
Public Class ContainsAny
    Inherits MatchPathBase

    Public Sub New()
        MyBase.New(MatchTypes.ContainsAny)
    End Sub

    Protected Overrides Function _Format(formatter As IExpressionFormatter) As String
        Return formatter.Format(Me)
    End Function
End Class
End Namespace
