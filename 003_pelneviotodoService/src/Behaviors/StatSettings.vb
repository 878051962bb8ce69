' Stat settings naming count and sum paths and holding an Options object of any StatOptionsBase
' subclass.
Imports System.Xml.Serialization
Imports pelnevio.Common.Utilities

Namespace Behaviors
    Public Class StatSettings
        Inherits LabeledBehaviorBase

        Shared Sub New()
            ' Runs once, before StatSettings is first used, and registers StatOptionsBase with
            ' XMLHelper for this type.
            XMLHelper.Register(Of StatSettings)({
            GetType(StatOptionsBase)
            })

        End Sub

        <XmlAttribute>
        Public Property CountPath As String = ""

        <XmlAttribute>
        Public Property SumPath As String = ""

        Public Property Options As StatOptionsBase
    End Class
End Namespace
