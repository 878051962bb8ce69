' Groups definitions without adding a level to their path: the group's DirectPath is its parent's,
' and its own path segment is empty. Its JSON is only its items' JSON, joined by commas.
Namespace Definition
    <Xml.Serialization.XmlRoot("ContentGroup")>
    Public Class DefinitionContentGroup
        Inherits DefinitionWithItems

        Public Overrides ReadOnly Property DirectPath As String
            Get
                Return ParentDefinition.DirectPath
            End Get
        End Property

        Protected Overrides Function _GetPathSegment() As String
            Return ""
        End Function


        Public Overrides Function ToJson() As String
            Return GetJson()
        End Function


        Public Function GetJson() As String
            ' No brackets are added, and with no items the text is empty.
            Return String.Join(",", Items.Select(Function(i) i.ToJson))

        End Function


    End Class

    Public Class DefinitionRootContentGroup
        Inherits DefinitionContentGroup

    End Class

End Namespace
