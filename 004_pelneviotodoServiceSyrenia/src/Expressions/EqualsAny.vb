' Path match node whose constructor sets EqualsAny as its match type and whose formatting calls
' the formatter's EqualsAny overload.
Imports System.Xml.Serialization

Namespace Expressions
<XmlRoot("EqualsAny")>
Public Class EqualsAny
    Inherits MatchPathBase

    Public Sub New()
        MyBase.New(MatchTypes.EqualsAny)
    End Sub

    Protected Overrides Function _Format(formatter As IExpressionFormatter) As String
        Return formatter.Format(Me)
    End Function
End Class
End Namespace
