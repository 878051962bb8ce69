' Definition tagged Abstract in both its XML root and its JSON summary, adding no members of its
' own.
Namespace Definition

    <Xml.Serialization.XmlRoot("Abstract")>
    Public Class DefinitionAbstract
        Inherits DefinitionObjectBase

        Public Overrides Function ToJson() As String
            Return DefinitionBase.ExtractJson(Me, "Abstract", "")
        End Function

    End Class

End Namespace
